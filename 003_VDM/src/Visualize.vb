' Declares the state of a DevExpress ribbon form used as a dashboard designer. The state includes
' the ribbon pages, groups and command items for dashboard item tools and rich-text editing, plus
' fields for a docked AI chat panel. The form implements five host interfaces (preview,
' publication request, progress, Bridgit and cancellable), so other components can work with it
' through those contracts instead of through the concrete form. Per-window fields hold an undo
' stack of dashboard snapshots, a mutation-in-progress flag, the active cancellation token and an
' ownership callback, and health and failure fields for the Bridgit host. Two Shared test switches
' and a Shared set of extended operation names apply to every window in the process. A name-keyed
' dictionary holds PivotGridControl instances, next to a check item and a separate Boolean.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Visualize
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IVisualizeDesignerPreviewHost
    Implements IVisualizeDesignerRequestPublicationHost
    Implements IVisualizeDesignerProgressHost
    Implements IVisualizeDesignerBridgitHost
    Implements IVisualizeDesignerCancellableHost

    ''' <summary>
    ''' As a Const, this text is substituted at every use when the code compiles, so all readers and
    ''' writers of the key see exactly the same string. Editing it changes every use at once.
    ''' Anything already stored under the previous text is not found under the new one.
    ''' </summary>
    Friend Const BridgitInitialStateKey As String = "Bridgit_InitialDashboardState_v1"
    ''' <summary>
    ''' This set is Shared, so one instance serves every Visualize window in the process. ReadOnly
    ''' fixes only the reference; the contents can still be added to or removed from. Unless it is
    ''' created with another comparer, HashSet(Of String) compares strings ordinally and
    ''' case-sensitively, so differently cased entries count as distinct.
    ''' </summary>
    Private Shared ReadOnly ExtendedVisualizeOperations As New HashSet(Of String) From {"set_data_source_filter", "upsert_parameter", "remove_parameter", "set_parameter_value", "clear_color_scheme", "add_hidden_dimension", "add_hidden_measure", "remove_hidden_data_item", "set_measure_filter", "set_visible_data_filter", "set_filter_selection", "clear_filter_selection", "set_range_selection", "upsert_format_rule", "remove_format_rule", "set_color_scheme_entry", "configure_measure_calculation"}
    ''' <summary>
    ''' Starts as Nothing, not as an empty string. VB's = operator treats Nothing and "" as equal,
    ''' and String.IsNullOrEmpty accepts both. Calling a member such as Length or Trim on it
    ''' directly throws NullReferenceException until some text has been assigned.
    ''' </summary>
    Private visualizeDesignerProgressText As String
    ''' <summary>
    ''' ReadOnly means this field can be assigned only in its declaration or in a constructor of
    ''' this class. Each window therefore keeps one dictionary for its whole life, although the
    ''' entries can change. Add throws ArgumentException on a duplicate key and
    ''' ArgumentNullException on a Nothing key, while indexer assignment replaces an existing entry.
    ''' Reading a missing key through the indexer throws KeyNotFoundException; TryGetValue does not.
    ''' </summary>
    Private ReadOnly visualizeDesignerCandidates As New Dictionary(Of String, VisualizeDesignerCandidate)

#Region "Windows Form Designer generated code "

    ''' <summary>
    ''' Under the usual form-designer pattern, components placed in this container are disposed
    ''' together with it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Assigning a new object to a WithEvents field detaches any Handles-clause handlers from the
    ''' old object and attaches them to the new one. Assigning Nothing just detaches them. Handlers
    ''' added with AddHandler do not move this way and stay on the old object.
    ''' </summary>
    Friend WithEvents BarButtonGroup3 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' Friend makes this field, and each similar one in the region, reachable from any code in the
    ''' same assembly, not only from this form. Because it is not WithEvents, a Handles clause
    ''' naming it will not compile, so its events must be wired with AddHandler.
    ''' </summary>
    Friend ChangeFontColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontColorItem
    Friend ChangeFontHighlightColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontHighlightColorItem
    ''' <summary>
    ''' Declaration order creates no nesting: ChangeTextCaseItem1 and the four case items after it
    ''' are independent fields of distinct types. Whether one appears inside another depends on how
    ''' the items are linked into the ribbon, not on their order in this list.
    ''' </summary>
    Friend ChangeTextCaseItem1 As DevExpress.XtraRichEdit.UI.ChangeTextCaseItem
    Friend MakeTextUpperCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextUpperCaseItem
    Friend MakeTextLowerCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextLowerCaseItem
    Friend CapitalizeEachWordCaseItem1 As DevExpress.XtraRichEdit.UI.CapitalizeEachWordCaseItem
    Friend ToggleTextCaseItem1 As DevExpress.XtraRichEdit.UI.ToggleTextCaseItem
    Friend ClearFormattingItem1 As DevExpress.XtraRichEdit.UI.ClearFormattingItem
    ''' <summary>
    ''' The BarButtonGroup fields are WithEvents while the rich-edit items declared around them are
    ''' not. A handler for a group's own events can therefore use Handles, but a handler for a
    ''' neighbouring item cannot.
    ''' </summary>
    Friend WithEvents BarButtonGroup4 As DevExpress.XtraBars.BarButtonGroup
    Friend ToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.ToggleBulletedListItem
    Friend ToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.ToggleNumberingListItem
    Friend ToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.ToggleMultiLevelListItem
    Friend WithEvents BarButtonGroup5 As DevExpress.XtraBars.BarButtonGroup
    Friend DecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.DecreaseIndentItem
    Friend IncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.IncreaseIndentItem
    Friend ToggleShowWhitespaceItem1 As DevExpress.XtraRichEdit.UI.ToggleShowWhitespaceItem
    Friend WithEvents BarButtonGroup6 As DevExpress.XtraBars.BarButtonGroup
    ''' <summary>
    ''' Each of the four paragraph alignment toggles is its own field of its own type. Hiding,
    ''' enabling or restyling alignment as a whole therefore means touching all four fields, not a
    ''' single shared one.
    ''' </summary>
    Friend ToggleParagraphAlignmentLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentLeftItem
    Friend ToggleParagraphAlignmentCenterItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentCenterItem
    Friend ToggleParagraphAlignmentRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentRightItem
    Friend ToggleParagraphAlignmentJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyItem
    Friend WithEvents BarButtonGroup7 As DevExpress.XtraBars.BarButtonGroup
    Friend ChangeParagraphLineSpacingItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphLineSpacingItem
    Friend SetSingleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSingleParagraphSpacingItem
    Friend SetSesquialteralParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSesquialteralParagraphSpacingItem
    Friend SetDoubleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetDoubleParagraphSpacingItem
    Friend ShowLineSpacingFormItem1 As DevExpress.XtraRichEdit.UI.ShowLineSpacingFormItem
    Friend AddSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingBeforeParagraphItem
    Friend RemoveSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingBeforeParagraphItem
    Friend AddSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingAfterParagraphItem
    Friend RemoveSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingAfterParagraphItem
    Friend ChangeParagraphBackColorItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphBackColorItem
    Friend GalleryChangeStyleItem1 As DevExpress.XtraRichEdit.UI.GalleryChangeStyleItem
    Friend FindItem1 As DevExpress.XtraRichEdit.UI.FindItem
    Friend ReplaceItem1 As DevExpress.XtraRichEdit.UI.ReplaceItem
    Friend InsertTableItem1 As DevExpress.XtraRichEdit.UI.InsertTableItem
    Friend InsertPictureItem1 As DevExpress.XtraRichEdit.UI.InsertPictureItem
    Friend InsertFloatingPictureItem1 As DevExpress.XtraRichEdit.UI.InsertFloatingPictureItem
    Friend InsertBookmarkItem1 As DevExpress.XtraRichEdit.UI.InsertBookmarkItem
    Friend InsertHyperlinkItem1 As DevExpress.XtraRichEdit.UI.InsertHyperlinkItem
    Friend InsertSymbolItem1 As DevExpress.XtraRichEdit.UI.InsertSymbolItem
    ''' <summary>
    ''' ChangePageColorItem1 is the last plain rich-edit command field before the run of WithEvents
    ''' table items begins.
    ''' </summary>
    Friend ChangePageColorItem1 As DevExpress.XtraRichEdit.UI.ChangePageColorItem
    ''' <summary>
    ''' From here on, the rich-edit table items are declared WithEvents, so Handles clauses can
    ''' target them, unlike the rich-edit items declared above.
    ''' </summary>
    Friend WithEvents ToggleFirstRowItem1 As DevExpress.XtraRichEdit.UI.ToggleFirstRowItem
    ''' <summary>
    ''' Together with ToggleFirstRowItem1, these six toggles cover first row, last row, banded rows,
    ''' first column, last column and banded columns, each as a separate WithEvents field of its own
    ''' type.
    ''' </summary>
    Friend WithEvents ToggleLastRowItem1 As DevExpress.XtraRichEdit.UI.ToggleLastRowItem
    Friend WithEvents ToggleBandedRowsItem1 As DevExpress.XtraRichEdit.UI.ToggleBandedRowsItem
    Friend WithEvents ToggleFirstColumnItem1 As DevExpress.XtraRichEdit.UI.ToggleFirstColumnItem
    Friend WithEvents ToggleLastColumnItem1 As DevExpress.XtraRichEdit.UI.ToggleLastColumnItem
    Friend WithEvents ToggleBandedColumnsItem1 As DevExpress.XtraRichEdit.UI.ToggleBandedColumnsItem
    Friend WithEvents GalleryChangeTableStyleItem1 As DevExpress.XtraRichEdit.UI.GalleryChangeTableStyleItem
    Friend WithEvents ChangeTableBorderLineStyleItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderLineStyleItem
    ''' <summary>
    ''' A DevExpress repository item holds editor settings rather than being a visible control. It
    ''' takes effect only when a bar edit item's Edit property refers to it. Declaring it next to
    ''' the line-style item does not link the two.
    ''' </summary>
    Friend WithEvents RepositoryItemBorderLineStyle1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemBorderLineStyle
    ''' <summary>
    ''' Like the line-style pair above, the line-weight item has its own repository item field next
    ''' to it. The two repository items are separate objects, so a setting changed on one does not
    ''' reach the other.
    ''' </summary>
    Friend WithEvents ChangeTableBorderLineWeightItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderLineWeightItem
    Friend WithEvents RepositoryItemBorderLineWeight1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemBorderLineWeight
    Friend WithEvents ChangeTableBorderColorItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBorderColorItem
    Friend WithEvents ChangeTableBordersItem1 As DevExpress.XtraRichEdit.UI.ChangeTableBordersItem
    Friend WithEvents ToggleTableCellsBottomBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomBorderItem
    Friend WithEvents ToggleTableCellsTopBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopBorderItem
    Friend WithEvents ToggleTableCellsLeftBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsLeftBorderItem
    Friend WithEvents ToggleTableCellsRightBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsRightBorderItem
    ''' <summary>
    ''' ResetTableCellsAllBordersItem1 sits among the border toggles but has a Reset type, not a
    ''' Toggle type. Code that gathers the border toggles by type therefore does not include it.
    ''' </summary>
    Friend WithEvents ResetTableCellsAllBordersItem1 As DevExpress.XtraRichEdit.UI.ResetTableCellsAllBordersItem
    Friend WithEvents ToggleTableCellsAllBordersItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsAllBordersItem
    Friend WithEvents ToggleTableCellsOutsideBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsOutsideBorderItem
    Friend WithEvents ToggleTableCellsInsideBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideBorderItem
    Friend WithEvents ToggleTableCellsInsideHorizontalBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideHorizontalBorderItem
    Friend WithEvents ToggleTableCellsInsideVerticalBorderItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsInsideVerticalBorderItem
    Friend WithEvents ToggleShowTableGridLinesItem1 As DevExpress.XtraRichEdit.UI.ToggleShowTableGridLinesItem
    Friend WithEvents ChangeTableCellsShadingItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsShadingItem
    Friend WithEvents SelectTableElementsItem1 As DevExpress.XtraRichEdit.UI.SelectTableElementsItem
    Friend WithEvents SelectTableCellItem1 As DevExpress.XtraRichEdit.UI.SelectTableCellItem
    Friend WithEvents SelectTableColumnItem1 As DevExpress.XtraRichEdit.UI.SelectTableColumnItem
    Friend WithEvents SelectTableRowItem1 As DevExpress.XtraRichEdit.UI.SelectTableRowItem
    Friend WithEvents SelectTableItem1 As DevExpress.XtraRichEdit.UI.SelectTableItem
    Friend WithEvents ShowTablePropertiesFormItem1 As DevExpress.XtraRichEdit.UI.ShowTablePropertiesFormItem
    Friend WithEvents DeleteTableElementsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableElementsItem
    Friend WithEvents ShowDeleteTableCellsFormItem1 As DevExpress.XtraRichEdit.UI.ShowDeleteTableCellsFormItem
    Friend WithEvents DeleteTableColumnsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableColumnsItem
    Friend WithEvents DeleteTableRowsItem1 As DevExpress.XtraRichEdit.UI.DeleteTableRowsItem
    Friend WithEvents DeleteTableItem1 As DevExpress.XtraRichEdit.UI.DeleteTableItem
    Friend WithEvents InsertTableRowAboveItem1 As DevExpress.XtraRichEdit.UI.InsertTableRowAboveItem
    Friend WithEvents InsertTableRowBelowItem1 As DevExpress.XtraRichEdit.UI.InsertTableRowBelowItem
    Friend WithEvents InsertTableColumnToLeftItem1 As DevExpress.XtraRichEdit.UI.InsertTableColumnToLeftItem
    Friend WithEvents InsertTableColumnToRightItem1 As DevExpress.XtraRichEdit.UI.InsertTableColumnToRightItem
    Friend WithEvents MergeTableCellsItem1 As DevExpress.XtraRichEdit.UI.MergeTableCellsItem
    ''' <summary>
    ''' Unlike its neighbours, neither this field nor its type name ends in Item. A search for an
    ''' Item-suffixed name for the split-cells command will not find it.
    ''' </summary>
    Friend WithEvents ShowSplitTableCellsForm1 As DevExpress.XtraRichEdit.UI.ShowSplitTableCellsForm
    Friend WithEvents SplitTableItem1 As DevExpress.XtraRichEdit.UI.SplitTableItem
    Friend WithEvents ToggleTableAutoFitItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitItem
    Friend WithEvents ToggleTableAutoFitContentsItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitContentsItem
    Friend WithEvents ToggleTableAutoFitWindowItem1 As DevExpress.XtraRichEdit.UI.ToggleTableAutoFitWindowItem
    Friend WithEvents ToggleTableFixedColumnWidthItem1 As DevExpress.XtraRichEdit.UI.ToggleTableFixedColumnWidthItem
    ''' <summary>
    ''' The nine cell alignment toggles starting here cover top, middle and bottom crossed with
    ''' left, center and right. They are declared column by column: the three left positions first,
    ''' then center, then right.
    ''' </summary>
    Friend WithEvents ToggleTableCellsTopLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopLeftAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleLeftAlignmentItem
    Friend WithEvents ToggleTableCellsBottomLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomLeftAlignmentItem
    Friend WithEvents ToggleTableCellsTopCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopCenterAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleCenterAlignmentItem
    Friend WithEvents ToggleTableCellsBottomCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomCenterAlignmentItem
    Friend WithEvents ToggleTableCellsTopRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopRightAlignmentItem
    Friend WithEvents ToggleTableCellsMiddleRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleRightAlignmentItem
    Friend WithEvents ToggleTableCellsBottomRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomRightAlignmentItem
    Friend WithEvents ShowTableOptionsFormItem1 As DevExpress.XtraRichEdit.UI.ShowTableOptionsFormItem
    ''' <summary>
    ''' WithEvents stops again here. The floating-object items from this point down are plain
    ''' fields, apart from the outline-weight repository item, so only that repository item can be
    ''' the target of a Handles clause.
    ''' </summary>
    Friend ChangeFloatingObjectFillColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectFillColorItem
    Friend ChangeFloatingObjectOutlineColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectOutlineColorItem
    Friend ChangeFloatingObjectOutlineWeightItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectOutlineWeightItem
    ''' <summary>
    ''' This repository item is WithEvents, while the outline-weight item beside it is not. Its
    ''' events can take a Handles clause, but the bar item's events need AddHandler.
    ''' </summary>
    Friend WithEvents RepositoryItemFloatingObjectOutlineWeight1 As DevExpress.XtraRichEdit.Forms.Design.RepositoryItemFloatingObjectOutlineWeight
    ''' <summary>
    ''' This item is followed by six distinct Set items for the wrap types: square, tight, through,
    ''' top and bottom, behind text, and in front of text. Each is a plain field, and none of them
    ''' is a property of this item.
    ''' </summary>
    Friend ChangeFloatingObjectTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectTextWrapTypeItem
    Friend SetFloatingObjectSquareTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectSquareTextWrapTypeItem
    Friend SetFloatingObjectTightTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTightTextWrapTypeItem
    Friend SetFloatingObjectThroughTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectThroughTextWrapTypeItem
    Friend SetFloatingObjectTopAndBottomTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopAndBottomTextWrapTypeItem
    Friend SetFloatingObjectBehindTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectBehindTextWrapTypeItem
    Friend SetFloatingObjectInFrontOfTextWrapTypeItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectInFrontOfTextWrapTypeItem
    ''' <summary>
    ''' The nine floating-object alignment items after this one are declared row by row: top, then
    ''' middle, then bottom, each left to right. This differs from the table cell alignment toggles
    ''' above, which run column by column, so the two groups cannot be matched up by position.
    ''' </summary>
    Friend ChangeFloatingObjectAlignmentItem1 As DevExpress.XtraRichEdit.UI.ChangeFloatingObjectAlignmentItem
    Friend SetFloatingObjectTopLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopLeftAlignmentItem
    Friend SetFloatingObjectTopCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopCenterAlignmentItem
    Friend SetFloatingObjectTopRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectTopRightAlignmentItem
    Friend SetFloatingObjectMiddleLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectMiddleLeftAlignmentItem
    Friend SetFloatingObjectMiddleCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectMiddleCenterAlignmentItem
    Friend SetFloatingObjectMiddleRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectMiddleRightAlignmentItem
    Friend SetFloatingObjectBottomLeftAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectBottomLeftAlignmentItem
    Friend SetFloatingObjectBottomCenterAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectBottomCenterAlignmentItem
    Friend SetFloatingObjectBottomRightAlignmentItem1 As DevExpress.XtraRichEdit.UI.SetFloatingObjectBottomRightAlignmentItem
    ''' <summary>
    ''' FloatingObjectBringForwardSubItem1 and FloatingObjectSendBackwardSubItem1 are each followed
    ''' by three fields of related types. The first has bring forward, bring to front and bring in
    ''' front of text. The second has send backward, send to back and send behind text.
    ''' </summary>
    Friend FloatingObjectBringForwardSubItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectBringForwardSubItem
    Friend FloatingObjectBringForwardItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectBringForwardItem
    Friend FloatingObjectBringToFrontItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectBringToFrontItem
    Friend FloatingObjectBringInFrontOfTextItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectBringInFrontOfTextItem
    Friend FloatingObjectSendBackwardSubItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectSendBackwardSubItem
    Friend FloatingObjectSendBackwardItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectSendBackwardItem
    Friend FloatingObjectSendToBackItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectSendToBackItem
    Friend FloatingObjectSendBehindTextItem1 As DevExpress.XtraRichEdit.UI.FloatingObjectSendBehindTextItem
    ''' <summary>
    ''' The numeric suffixes are not aligned across control types. For example, DataRibbonPage1 sits
    ''' beside DashboardItemDesignRibbonPage11, so a suffix does not identify which category a page
    ''' or group belongs to. The parent of each page and group is set wherever the ribbon is built,
    ''' not by its name or its position in this list.
    ''' </summary>
    Friend WithEvents PivotToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.PivotToolsRibbonPageCategory
    ''' <summary>
    ''' The block under PivotToolsRibbonPageCategory1 declares a data page with filtering and
    ''' interactivity groups but no master filter group, unlike the grid block that follows it.
    ''' </summary>
    Friend WithEvents DataRibbonPage1 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    ''' <summary>
    ''' The pivot layout and indicators group fields are not declared in this pivot block.
    ''' PivotLayoutRibbonPageGroup1 and IndicatorsRibbonPageGroup1 appear at the very end of the
    ''' region instead.
    ''' </summary>
    Friend WithEvents DashboardItemDesignRibbonPage11 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup11 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    ''' <summary>
    ''' Most blocks from here follow one shape: a page category, a DataRibbonPage with its groups,
    ''' then a DashboardItemDesignRibbonPage with a CommonItemDesignRibbonPageGroup and groups for
    ''' that kind of item. The image tools block differs by having no data page.
    ''' </summary>
    Friend WithEvents GridToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GridToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage2 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup2 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup1 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup2 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage1 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup1 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents GridStyleRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GridStyleRibbonPageGroup
    Friend WithEvents GridLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GridLayoutRibbonPageGroup
    Friend WithEvents GridColumnWidthModeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GridColumnWidthModeRibbonPageGroup
    Friend WithEvents ChartToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ChartToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage3 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup3 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup2 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup3 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    ''' <summary>
    ''' TargetDimensionsRibbonPageGroup1 is declared in the chart block and
    ''' TargetDimensionsRibbonPageGroup2 in the pies block. No other block declares a group of this
    ''' type.
    ''' </summary>
    Friend WithEvents TargetDimensionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TargetDimensionsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage2 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup2 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ChartLayoutPageGroup1 As DevExpress.DashboardWin.Bars.ChartLayoutPageGroup
    Friend WithEvents ChartLegendPositionPageGroup1 As DevExpress.DashboardWin.Bars.ChartLegendPositionPageGroup
    Friend WithEvents ChartStylePageGroup1 As DevExpress.DashboardWin.Bars.ChartStylePageGroup
    ''' <summary>
    ''' ColoringOptionsRibbonPageGroup1 through 5 sit in the chart, scatter chart, pies, range
    ''' filter and pie map blocks, in that order. No other block, including grid, gauges and cards,
    ''' declares one.
    ''' </summary>
    Friend WithEvents ColoringOptionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    Friend WithEvents ScatterChartToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ScatterChartToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage4 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup4 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup3 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup4 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage3 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup3 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    ''' <summary>
    ''' The scatter chart groups have their own types and are not further instances of the chart
    ''' groups above. Changing the chart layout, legend or style group fields does not affect these.
    ''' </summary>
    Friend WithEvents ScatterChartLayoutPageGroup1 As DevExpress.DashboardWin.Bars.ScatterChartLayoutPageGroup
    Friend WithEvents ScatterChartPointLabelPageGroup1 As DevExpress.DashboardWin.Bars.ScatterChartPointLabelPageGroup
    Friend WithEvents ScatterChartLegendPositionPageGroup1 As DevExpress.DashboardWin.Bars.ScatterChartLegendPositionPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    Friend WithEvents PiesToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.PiesToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage5 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup5 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup4 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup5 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents TargetDimensionsRibbonPageGroup2 As DevExpress.DashboardWin.Bars.TargetDimensionsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage4 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup4 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    ''' <summary>
    ''' ContentArrangementRibbonPageGroup1, 2 and 3 are declared in the pies, gauges and cards
    ''' blocks respectively. They are three separate objects of the same type.
    ''' </summary>
    Friend WithEvents ContentArrangementRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup
    Friend WithEvents PieLabelsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PieLabelsRibbonPageGroup
    Friend WithEvents PieStyleRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PieStyleRibbonPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup3 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    Friend WithEvents GaugesToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GaugesToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage6 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup6 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup5 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup6 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage5 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup5 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ContentArrangementRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup
    Friend WithEvents GaugeStyleRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GaugeStyleRibbonPageGroup
    Friend WithEvents GaugesLabelsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GaugesLabelsRibbonPageGroup
    Friend WithEvents CardsToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.CardsToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage7 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup7 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup6 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup7 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage6 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup6 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ContentArrangementRibbonPageGroup3 As DevExpress.DashboardWin.Bars.ContentArrangementRibbonPageGroup
    ''' <summary>
    ''' The range filter block has no master filter group. Besides filtering and interactivity, it
    ''' declares its own series type, interactivity and coloring options groups under its design
    ''' page.
    ''' </summary>
    Friend WithEvents RangeFilterToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.RangeFilterToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage8 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup8 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup8 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage10 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup10 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents RangeFilterSeriesTypeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.RangeFilterSeriesTypeRibbonPageGroup
    Friend WithEvents RangeFilterInteractivityRibbonPageGroup1 As DevExpress.DashboardWin.Bars.RangeFilterInteractivityRibbonPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup4 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    ''' <summary>
    ''' Each of the four map blocks (choropleth, geo point, bubble and pie map) declares a shapefile
    ''' group, a navigation group and a shape-labels attribute group. The geo point, bubble and pie
    ''' map blocks also declare a clusterization group, while the choropleth block does not.
    ''' </summary>
    Friend WithEvents ChoroplethMapToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ChoroplethMapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage9 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup9 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup7 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup9 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage12 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup12 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents MapShapefileRibbonPageGroup1 As DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup
    Friend WithEvents MapNavigationPageGroup1 As DevExpress.DashboardWin.Bars.MapNavigationPageGroup
    Friend WithEvents MapShapeLabelsAttributePageGroup1 As DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup
    ''' <summary>
    ''' MapLegendPositionPageGroup1, 2 and 3 belong to the choropleth, bubble and pie map blocks.
    ''' The geo point map block declares no legend position group.
    ''' </summary>
    Friend WithEvents MapLegendPositionPageGroup1 As DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup
    Friend WithEvents GeoPointMapToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GeoPointMapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage10 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup10 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup8 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup10 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents GeoPointMapClusterizationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage13 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup13 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents MapShapefileRibbonPageGroup2 As DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup
    Friend WithEvents MapNavigationPageGroup2 As DevExpress.DashboardWin.Bars.MapNavigationPageGroup
    Friend WithEvents MapShapeLabelsAttributePageGroup2 As DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup
    Friend WithEvents BubbleMapToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.BubbleMapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage11 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup11 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup9 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup11 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents GeoPointMapClusterizationRibbonPageGroup2 As DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage14 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup14 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents MapShapefileRibbonPageGroup3 As DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup
    Friend WithEvents MapNavigationPageGroup3 As DevExpress.DashboardWin.Bars.MapNavigationPageGroup
    Friend WithEvents MapShapeLabelsAttributePageGroup3 As DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup
    Friend WithEvents MapLegendPositionPageGroup2 As DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup
    ''' <summary>
    ''' WeightedLegendPageGroup1 and 2 are declared only in the bubble map and pie map blocks.
    ''' </summary>
    Friend WithEvents WeightedLegendPageGroup1 As DevExpress.DashboardWin.Bars.WeightedLegendPageGroup
    Friend WithEvents PieMapToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.PieMapToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage12 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup12 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents MasterFilterRibbonPageGroup10 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup12 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents GeoPointMapClusterizationRibbonPageGroup3 As DevExpress.DashboardWin.Bars.GeoPointMapClusterizationRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage15 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup15 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents MapShapefileRibbonPageGroup4 As DevExpress.DashboardWin.Bars.MapShapefileRibbonPageGroup
    Friend WithEvents MapNavigationPageGroup4 As DevExpress.DashboardWin.Bars.MapNavigationPageGroup
    Friend WithEvents MapShapeLabelsAttributePageGroup4 As DevExpress.DashboardWin.Bars.MapShapeLabelsAttributePageGroup
    Friend WithEvents MapLegendPositionPageGroup3 As DevExpress.DashboardWin.Bars.MapLegendPositionPageGroup
    Friend WithEvents WeightedLegendPageGroup2 As DevExpress.DashboardWin.Bars.WeightedLegendPageGroup
    ''' <summary>
    ''' PieMapOptionsPageGroup1 is the only field of its type. It appears only in the pie map block,
    ''' which also carries the fifth coloring options group.
    ''' </summary>
    Friend WithEvents PieMapOptionsPageGroup1 As DevExpress.DashboardWin.Bars.PieMapOptionsPageGroup
    Friend WithEvents ColoringOptionsRibbonPageGroup5 As DevExpress.DashboardWin.Bars.ColoringOptionsRibbonPageGroup
    ''' <summary>
    ''' Like the range filter block, the filter element block has no master filter group. It adds a
    ''' filter element type group, a tree view layout group and an item options group.
    ''' </summary>
    Friend WithEvents FilterElementToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.FilterElementToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage13 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup13 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup13 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage17 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup17 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents FilterElementTypeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FilterElementTypeRibbonPageGroup
    Friend WithEvents TreeViewLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TreeViewLayoutRibbonPageGroup
    Friend WithEvents FilterElementItemOptionsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FilterElementItemOptionsRibbonPageGroup
    ''' <summary>
    ''' The bound image block uses ImageSizeModeRibbonPageGroup2 and ImageAlignmentRibbonPageGroup2.
    ''' The suffix-1 fields of the same two types are declared later, in the image tools block, and
    ''' the two pairs are separate objects.
    ''' </summary>
    Friend WithEvents BoundImageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.BoundImageToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage14 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup14 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup14 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage8 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup8 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageSizeModeRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup
    Friend WithEvents ImageAlignmentRibbonPageGroup2 As DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup
    ''' <summary>
    ''' The text box block follows the common shape and adds a single TextBoxEditingRibbonPageGroup1
    ''' field.
    ''' </summary>
    Friend WithEvents TextBoxToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TextBoxToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage15 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents FilteringRibbonPageGroup15 As DevExpress.DashboardWin.Bars.FilteringRibbonPageGroup
    Friend WithEvents InteractivitySettingsRibbonPageGroup15 As DevExpress.DashboardWin.Bars.InteractivitySettingsRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage9 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup9 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents TextBoxEditingRibbonPageGroup1 As DevExpress.DashboardWin.Bars.TextBoxEditingRibbonPageGroup
    ''' <summary>
    ''' The group tools block declares a data page holding only a master filter group, with no
    ''' filtering or interactivity group.
    ''' </summary>
    Friend WithEvents GroupToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.GroupToolsRibbonPageCategory
    Friend WithEvents DataRibbonPage16 As DevExpress.DashboardWin.Bars.DataRibbonPage
    Friend WithEvents MasterFilterRibbonPageGroup11 As DevExpress.DashboardWin.Bars.MasterFilterRibbonPageGroup
    Friend WithEvents DashboardItemDesignRibbonPage16 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup16 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    ''' <summary>
    ''' The image tools block has no DataRibbonPage. It declares only a design page with its common
    ''' group and the open, size mode and alignment groups.
    ''' </summary>
    Friend WithEvents ImageToolsRibbonPageCategory1 As DevExpress.DashboardWin.Bars.ImageToolsRibbonPageCategory
    Friend WithEvents DashboardItemDesignRibbonPage7 As DevExpress.DashboardWin.Bars.DashboardItemDesignRibbonPage
    Friend WithEvents CommonItemDesignRibbonPageGroup7 As DevExpress.DashboardWin.Bars.CommonItemDesignRibbonPageGroup
    Friend WithEvents ImageOpenRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageOpenRibbonPageGroup
    Friend WithEvents ImageSizeModeRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageSizeModeRibbonPageGroup
    Friend WithEvents ImageAlignmentRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ImageAlignmentRibbonPageGroup
    Friend WithEvents TextBoxEditorRibbonPageCategory1 As DevExpress.DashboardWin.Bars.TextBoxEditorRibbonPageCategory
    ''' <summary>
    ''' These rich-edit pages and groups are not WithEvents, so they cannot take Handles clauses.
    ''' </summary>
    Friend FileRibbonPage1 As DevExpress.XtraRichEdit.UI.FileRibbonPage
    ''' <summary>
    ''' CommonRibbonPageGroup1 is a rich-edit type from XtraRichEdit.UI. It is unrelated to the
    ''' dashboard CommonItemDesignRibbonPageGroup fields above despite the similar name.
    ''' </summary>
    Friend CommonRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.CommonRibbonPageGroup
    ''' <summary>
    ''' HomeRibbonPage2 is XtraRichEdit.UI.HomeRibbonPage, while HomeRibbonPage1 further down is
    ''' DashboardWin.Bars.HomeRibbonPage. The fully qualified type names keep them apart. With both
    ''' namespaces imported, the bare name HomeRibbonPage would be ambiguous.
    ''' </summary>
    Friend HomeRibbonPage2 As DevExpress.XtraRichEdit.UI.HomeRibbonPage
    Friend ClipboardRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup
    Friend FontRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.FontRibbonPageGroup
    Friend ParagraphRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup
    Friend StylesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.StylesRibbonPageGroup
    Friend EditingRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup
    Friend InsertRibbonPage1 As DevExpress.XtraRichEdit.UI.InsertRibbonPage
    Friend TablesRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.TablesRibbonPageGroup
    Friend IllustrationsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.IllustrationsRibbonPageGroup
    Friend LinksRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.LinksRibbonPageGroup
    Friend SymbolsRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.SymbolsRibbonPageGroup
    Friend PageLayoutRibbonPage1 As DevExpress.XtraRichEdit.UI.PageLayoutRibbonPage
    Friend PageBackgroundRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.PageBackgroundRibbonPageGroup
    ''' <summary>
    ''' The table design and table layout pages, with each of their groups, are WithEvents. The
    ''' rich-edit pages before them and the floating picture page after them are plain fields.
    ''' </summary>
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
    ''' <summary>
    ''' The floating picture page and its two groups return to plain fields, so their events need
    ''' AddHandler like the other non-WithEvents rich-edit pages.
    ''' </summary>
    Friend FloatingPictureToolsFormatPage1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsFormatPage
    Friend FloatingPictureToolsShapeStylesPageGroup1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsShapeStylesPageGroup
    Friend FloatingPictureToolsArrangePageGroup1 As DevExpress.XtraRichEdit.UI.FloatingPictureToolsArrangePageGroup
    ''' <summary>
    ''' This dashboard home page is followed by its group fields: file, quick access history,
    ''' history, insert, item operation, group operation and dashboard design. All are WithEvents,
    ''' unlike the rich-edit home page above.
    ''' </summary>
    Friend WithEvents HomeRibbonPage1 As DevExpress.DashboardWin.Bars.HomeRibbonPage
    Friend WithEvents FileRibbonPageGroup1 As DevExpress.DashboardWin.Bars.FileRibbonPageGroup
    Friend WithEvents QuickAccessHistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.QuickAccessHistoryRibbonPageGroup
    Friend WithEvents HistoryRibbonPageGroup1 As DevExpress.DashboardWin.Bars.HistoryRibbonPageGroup
    Friend WithEvents InsertRibbonPageGroup1 As DevExpress.DashboardWin.Bars.InsertRibbonPageGroup
    Friend WithEvents ItemOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.ItemOperationRibbonPageGroup
    Friend WithEvents GroupOperationRibbonPageGroup1 As DevExpress.DashboardWin.Bars.GroupOperationRibbonPageGroup
    Friend WithEvents DashboardDesignRibbonPageGroup1 As DevExpress.DashboardWin.Bars.DashboardDesignRibbonPageGroup
    Friend WithEvents DataSourceRibbonPage1 As DevExpress.DashboardWin.Bars.DataSourceRibbonPage
    ''' <summary>
    ''' Each convert item is its own WithEvents field. The two Base-named items,
    ''' ConvertGeoPointMapBaseBarItem1 and ConvertToFilterElementsBaseBarItem1, are types of their
    ''' own, declared just before the specific items that share their name prefix.
    ''' </summary>
    Friend WithEvents ConvertToGaugeBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGaugeBarItem
    Friend WithEvents ConvertToCardBarItem1 As DevExpress.DashboardWin.Bars.ConvertToCardBarItem
    Friend WithEvents ConvertToTreemapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTreemapBarItem
    Friend WithEvents ConvertToChoroplethMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToChoroplethMapBarItem
    Friend WithEvents ConvertGeoPointMapBaseBarItem1 As DevExpress.DashboardWin.Bars.ConvertGeoPointMapBaseBarItem
    Friend WithEvents ConvertToGeoPointMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToGeoPointMapBarItem
    Friend WithEvents ConvertToBubbleMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToBubbleMapBarItem
    Friend WithEvents ConvertToPieMapBarItem1 As DevExpress.DashboardWin.Bars.ConvertToPieMapBarItem
    Friend WithEvents ConvertToRangeFilterBarItem1 As DevExpress.DashboardWin.Bars.ConvertToRangeFilterBarItem
    Friend WithEvents ConvertToFilterElementsBaseBarItem1 As DevExpress.DashboardWin.Bars.ConvertToFilterElementsBaseBarItem
    Friend WithEvents ConvertToComboBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToComboBoxBarItem
    Friend WithEvents ConvertToListBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToListBoxBarItem
    Friend WithEvents ConvertToTreeViewBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTreeViewBarItem
    Friend WithEvents ConvertToDateFilterBarItem1 As DevExpress.DashboardWin.Bars.ConvertToDateFilterBarItem
    Friend WithEvents ConvertToBoundImageBarItem1 As DevExpress.DashboardWin.Bars.ConvertToBoundImageBarItem
    Friend WithEvents ConvertToTextBoxBarItem1 As DevExpress.DashboardWin.Bars.ConvertToTextBoxBarItem
    ''' <summary>
    ''' The parameters and calculated field items are WithEvents like the other dashboard bar items,
    ''' so an ItemClick handler for either can be written with a Handles clause.
    ''' </summary>
    Friend WithEvents DashboardParametersBarItem1 As DevExpress.DashboardWin.Bars.DashboardParametersBarItem
    Friend WithEvents AddCalculatedFieldBarItem1 As DevExpress.DashboardWin.Bars.AddCalculatedFieldBarItem
    Friend WithEvents DashboardSkinsBarItem6 As DevExpress.DashboardWin.Bars.DashboardSkinsBarItem
    Friend WithEvents DashboardSkinDropDownButtonItem5 As DevExpress.DashboardWin.Bars.DashboardSkinDropDownButtonItem
    Friend WithEvents DashboardSkinPaletteRibbonGalleryBarItem4 As DevExpress.DashboardWin.Bars.DashboardSkinPaletteRibbonGalleryBarItem
    Friend WithEvents ShowItemCaptionBarItem1 As DevExpress.DashboardWin.Bars.ShowItemCaptionBarItem
    Friend WithEvents EditItemNamesBarItem1 As DevExpress.DashboardWin.Bars.EditItemNamesBarItem
    ''' <summary>
    ''' The pivot items are declared in runs. There are show totals with column and row totals, show
    ''' grand totals with column and row grand totals, layout type with compact and tabular, row
    ''' totals position with top and bottom, column totals position with near and far, and values
    ''' position with columns and rows. The run ends with a reset item.
    ''' </summary>
    Friend WithEvents PivotShowTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowTotalsBarItem
    Friend WithEvents PivotShowColumnTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowColumnTotalsBarItem
    Friend WithEvents PivotShowRowTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowRowTotalsBarItem
    Friend WithEvents PivotShowGrandTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowGrandTotalsBarItem
    Friend WithEvents PivotShowColumnGrandTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowColumnGrandTotalsBarItem
    Friend WithEvents PivotShowRowGrandTotalsBarItem1 As DevExpress.DashboardWin.Bars.PivotShowRowGrandTotalsBarItem
    Friend WithEvents PivotLayoutTypeBarItem1 As DevExpress.DashboardWin.Bars.PivotLayoutTypeBarItem
    Friend WithEvents PivotLayoutTypeCompactBarItem1 As DevExpress.DashboardWin.Bars.PivotLayoutTypeCompactBarItem
    Friend WithEvents PivotLayoutTypeTabularBarItem1 As DevExpress.DashboardWin.Bars.PivotLayoutTypeTabularBarItem
    Friend WithEvents PivotRowTotalsPositionBarItem1 As DevExpress.DashboardWin.Bars.PivotRowTotalsPositionBarItem
    Friend WithEvents PivotRowTotalsPositionTopBarItem1 As DevExpress.DashboardWin.Bars.PivotRowTotalsPositionTopBarItem
    Friend WithEvents PivotRowTotalsPositionBottomBarItem1 As DevExpress.DashboardWin.Bars.PivotRowTotalsPositionBottomBarItem
    Friend WithEvents PivotColumnTotalsPositionBarItem1 As DevExpress.DashboardWin.Bars.PivotColumnTotalsPositionBarItem
    Friend WithEvents PivotColumnTotalsPositionNearBarItem1 As DevExpress.DashboardWin.Bars.PivotColumnTotalsPositionNearBarItem
    Friend WithEvents PivotColumnTotalsPositionFarBarItem1 As DevExpress.DashboardWin.Bars.PivotColumnTotalsPositionFarBarItem
    Friend WithEvents PivotValuesPositionBarItem1 As DevExpress.DashboardWin.Bars.PivotValuesPositionBarItem
    Friend WithEvents PivotValuesPositionColumnsBarItem1 As DevExpress.DashboardWin.Bars.PivotValuesPositionColumnsBarItem
    Friend WithEvents PivotValuesPositionRowsBarItem1 As DevExpress.DashboardWin.Bars.PivotValuesPositionRowsBarItem
    Friend WithEvents PivotResetLayoutOptionsBarItem1 As DevExpress.DashboardWin.Bars.PivotResetLayoutOptionsBarItem
    Friend WithEvents IndicatorsSettingsBarItem1 As DevExpress.DashboardWin.Bars.IndicatorsSettingsBarItem
    ''' <summary>
    ''' Six gallery items follow: legend position for chart, scatter chart, map and weighted legend,
    ''' and series type for chart and range filter. Each has its own type, so they are not
    ''' interchangeable.
    ''' </summary>
    Friend WithEvents GalleryChartLegendPositionItem1 As DevExpress.DashboardWin.Bars.GalleryChartLegendPositionItem
    Friend WithEvents GalleryChartSeriesTypeItem1 As DevExpress.DashboardWin.Bars.GalleryChartSeriesTypeItem
    Friend WithEvents GalleryScatterChartLegendPositionItem1 As DevExpress.DashboardWin.Bars.GalleryScatterChartLegendPositionItem
    Friend WithEvents GalleryRangeFilterSeriesTypeItem1 As DevExpress.DashboardWin.Bars.GalleryRangeFilterSeriesTypeItem
    Friend WithEvents GalleryMapLegendPositionItem1 As DevExpress.DashboardWin.Bars.GalleryMapLegendPositionItem
    Friend WithEvents GalleryWeightedLegendPositionItem1 As DevExpress.DashboardWin.Bars.GalleryWeightedLegendPositionItem
    ''' <summary>
    ''' The nine Rotate90 cell alignment toggles starting here cover every combination of top,
    ''' middle and bottom with left, center and right. They are declared from bottom-left up to
    ''' top-right.
    ''' </summary>
    Friend WithEvents ToggleTableCellsBottomLeftRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomLeftRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsBottomCenterRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomCenterRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsBottomRightRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomRightRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleLeftRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleLeftRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleCenterRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleCenterRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleRightRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleRightRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsTopLeftRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopLeftRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsTopCenterRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopCenterRotate90AlignmentItem
    Friend WithEvents ToggleTableCellsTopRightRotate90AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopRightRotate90AlignmentItem
    ''' <summary>
    ''' The nine Rotate270 toggles are declared in the reverse order of the Rotate90 ones, from
    ''' top-right down to bottom-left. Code that pairs the two sets by position would mismatch them.
    ''' </summary>
    Friend WithEvents ToggleTableCellsTopRightRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopRightRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsTopCenterRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopCenterRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsTopLeftRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsTopLeftRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleRightRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleRightRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleCenterRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleCenterRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsMiddleLeftRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsMiddleLeftRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsBottomRightRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomRightRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsBottomCenterRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomCenterRotate270AlignmentItem
    Friend WithEvents ToggleTableCellsBottomLeftRotate270AlignmentItem1 As DevExpress.XtraRichEdit.UI.ToggleTableCellsBottomLeftRotate270AlignmentItem
    ''' <summary>
    ''' Five text direction items follow: horizontal, vertical, rotate all 90, rotate all 270 and
    ''' rotate Asian 270. Each is a separate WithEvents field.
    ''' </summary>
    Friend WithEvents ChangeTableCellsHorizontalTextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsHorizontalTextDirectionItem
    Friend WithEvents ChangeTableCellsVerticalTextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsVerticalTextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAll90TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAll90TextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAll270TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAll270TextDirectionItem
    Friend WithEvents ChangeTableCellsRotateAsian270TextDirectionItem1 As DevExpress.XtraRichEdit.UI.ChangeTableCellsRotateAsian270TextDirectionItem
    ''' <summary>
    ''' PivotLayoutRibbonPageGroup1 is declared here at the end of the region, apart from the pivot
    ''' and grid blocks. Searching those blocks alone will not find it.
    ''' </summary>
    Friend WithEvents PivotLayoutRibbonPageGroup1 As DevExpress.DashboardWin.Bars.PivotLayoutRibbonPageGroup
    ''' <summary>
    ''' IndicatorsRibbonPageGroup1 is likewise declared apart from IndicatorsSettingsBarItem1 and
    ''' from the pivot block. Declaration order does not place the item in the group.
    ''' </summary>
    Friend WithEvents IndicatorsRibbonPageGroup1 As DevExpress.DashboardWin.Bars.IndicatorsRibbonPageGroup

#End Region

    ''' <summary>
    ''' Boolean fields start False until code sets them.
    ''' </summary>
    Private VisualizeOpened As Boolean
    ''' <summary>
    ''' VisualizeOpened and Opened are two independent Booleans. Setting either one leaves the other
    ''' False, so code that checks one learns nothing about the other.
    ''' </summary>
    Private Opened As Boolean

#Region "Visualize Designer Bridgit Entrypoint"
    ''' <summary>
    ''' The entry point button is not WithEvents, so its ItemClick must be wired with AddHandler.
    ''' Each AddHandler adds another subscription: wiring the same handler twice runs it twice per
    ''' click, and each RemoveHandler takes away one subscription.
    ''' </summary>
    Private bridgitDesignerEntryPoint As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' In DevExpress docking, a DockManager owns the dock panels created through it. This field and
    ''' the panel field below are separate references, and nothing in the declarations forces the
    ''' panel to belong to this manager.
    ''' </summary>
    Private bridgitDesignerDockManager As DevExpress.XtraBars.Docking.DockManager
    ''' <summary>
    ''' This field holds a single DockPanel reference and starts as Nothing. Its own events, like
    ''' those of the manager above, need AddHandler because neither field is WithEvents.
    ''' </summary>
    Private bridgitDesignerDockPanel As DevExpress.XtraBars.Docking.DockPanel
    ''' <summary>
    ''' PanelControl is a container control. Disposing a WinForms control also disposes the child
    ''' controls in its Controls collection, so disposing this host disposes whatever has been
    ''' placed inside it.
    ''' </summary>
    Private bridgitDesignerDockContentHost As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' This chat control and the docking fields above it are not WithEvents. Their events can only
    ''' be wired with AddHandler and unwired with RemoveHandler.
    ''' </summary>
    Private designerAiChat As DevExpress.AIIntegration.WinForms.Chat.AIChatControl
    ''' <summary>
    ''' ReadOnly means this id is fixed once the constructor finishes. It stays the same for the
    ''' lifetime of this window.
    ''' </summary>
    Private ReadOnly designerChatId As String = "VizDesigner_" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Starts False and belongs to each window, so initializing the chat in one Visualize window
    ''' leaves this flag False in every other window.
    ''' </summary>
    Private designerChatInitialized As Boolean
    ''' <summary>
    ''' Also starts False and is per window. Nothing in its declaration ties it to
    ''' designerChatInitialized, so each flag has to be set on its own.
    ''' </summary>
    Private designerIncludeLayout As Boolean
    ''' <summary>
    ''' This flag starts False and the failure text starts Nothing. A new window therefore reads as
    ''' not healthy, with no failure text, until code assigns them.
    ''' </summary>
    Private designerBridgitHostHealthy As Boolean
    Private designerBridgitHostFailure As String
    ''' <summary>
    ''' These switches are Shared. Setting one affects every Visualize window in the process. The
    ''' value also stays set after the window that set it closes, until some code assigns False
    ''' again.
    ''' </summary>
    Private Shared visualizeDesignerTestThrowAfterMutation As Boolean
    Private Shared visualizeDesignerTestForceRollbackVerificationFailure As Boolean
    ''' <summary>
    ''' A Stack returns the most recently pushed snapshot first, so restores run newest to oldest.
    ''' Pop and Peek on an empty stack throw InvalidOperationException, so check Count first or use
    ''' TryPop. Stack(Of T) itself imposes no limit on how many snapshots it holds.
    ''' </summary>
    Private ReadOnly designerUndoSnapshots As New Stack(Of VisualizeDesignerDashboardSnapshot)
    ''' <summary>
    ''' A plain Boolean provides no locking. Testing it and then setting it acts as a guard only
    ''' when both steps run on the same thread.
    ''' </summary>
    Private designerMutationInProgress As Boolean
    ''' <summary>
    ''' CancellationToken is a structure, so this field is never Nothing. Its default value cannot
    ''' be canceled: CanBeCanceled is False and IsCancellationRequested stays False. Assigning a
    ''' token copies the structure, but the copy still observes the same CancellationTokenSource.
    ''' </summary>
    Private designerActiveCancellation As System.Threading.CancellationToken
    ''' <summary>
    ''' This starts as Nothing. Invoking it while Nothing throws NullReferenceException, so test it
    ''' first or call it with ?.Invoke. In VB that call yields a nullable Boolean, and Nothing
    ''' counts as False in an If.
    ''' </summary>
    Private designerActiveOwnership As Func(Of Boolean)
    ''' <summary>
    ''' An instance field starting False, unlike the Shared test switches above. Each window counts
    ''' as not a preview until code sets it, and setting it in one window does not affect the
    ''' others.
    ''' </summary>
    Private isBridgitPreview As Boolean
#End Region

    ''' <summary>
    ''' This check item is not WithEvents, so its CheckedChanged handler must be attached with
    ''' AddHandler.
    ''' </summary>
    Private pivotAutoWidthBarItem As DevExpress.XtraBars.BarCheckItem
    ''' <summary>
    ''' Starts False for each window. If an exception is thrown after it is set to True and before
    ''' it is cleared, it stays True unless the clearing is done in a Finally block.
    ''' </summary>
    Private syncingPivotAutoWidthBarItem As Boolean
    ''' <summary>
    ''' Keys use the default ordinal, case-sensitive string comparison. Add throws on a key that
    ''' already exists, while indexer assignment replaces the control stored for it. Each stored
    ''' control stays reachable through this dictionary until its entry is removed, even after it
    ''' has been disposed or replaced on the dashboard. A lookup can therefore return a disposed
    ''' control unless stale entries are removed.
    ''' </summary>
    Private ReadOnly pivotControlsByDashboardItem As New Dictionary(Of String, DevExpress.XtraPivotGrid.PivotGridControl)

End Class
