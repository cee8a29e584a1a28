' Stands in for DevExpress XtraRichEdit.UI: the rich edit ribbon's items, pages and groups (plain bar items) and the bar controller.
Namespace DevExpress.XtraRichEdit.UI
    ''' <summary>
    ''' Every ribbon item, page and group here is an empty subclass of a plain XtraBars item,
    ''' sub-item, edit item, check item, page or page group, so it carries no command and no
    ''' caption, image or state of its own. In DevExpress these items are bound to rich edit
    ''' commands, and clicking one acts on the bound RichEditControl. The only members that add
    ''' anything are five properties on the table style gallery item and the controller's list and
    ''' control. None of them adds behaviour: they only keep what is assigned.
    ''' </summary>
    Public Class AddSpacingAfterParagraphItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class AddSpacingBeforeParagraphItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class CapitalizeEachWordCaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeFloatingObjectAlignmentItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeFloatingObjectFillColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeFloatingObjectOutlineColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeFloatingObjectOutlineWeightItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ChangeFloatingObjectTextWrapTypeItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeFontColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeFontHighlightColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeFontNameItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ChangeFontSizeItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ChangePageColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeParagraphBackColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeParagraphLineSpacingItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeTableBorderColorItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableBorderLineStyleItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ChangeTableBorderLineWeightItem : Inherits DevExpress.XtraBars.BarEditItem : End Class
    Public Class ChangeTableBordersItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ChangeTableCellsHorizontalTextDirectionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableCellsRotateAll270TextDirectionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableCellsRotateAll90TextDirectionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableCellsRotateAsian270TextDirectionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableCellsShadingItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTableCellsVerticalTextDirectionItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ChangeTextCaseItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ClearFormattingItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ClipboardRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class CommonRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class CopyItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class CutItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DecreaseIndentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteTableColumnsItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteTableElementsItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class DeleteTableItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteTableRowsItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class DeleteWatermarkItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class EditingRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FileOpenItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FileRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class FindItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectBringForwardItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectBringForwardSubItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class FloatingObjectBringInFrontOfTextItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectBringToFrontItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectSendBackwardItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectSendBackwardSubItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class FloatingObjectSendBehindTextItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingObjectSendToBackItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FloatingPictureToolsArrangePageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FloatingPictureToolsFormatPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class FloatingPictureToolsShapeStylesPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FontRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class FontSizeDecreaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class FontSizeIncreaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class GalleryChangeStyleItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    ''' <summary>
    ''' These properties only keep what is assigned, and the gallery is never filled with table
    ''' styles, unlike DevExpress, where the gallery lists the document's table styles.
    ''' </summary>
    Public Class GalleryChangeTableStyleItem : Inherits DevExpress.XtraBars.RibbonGalleryBarItem
        Public Property CurrentItem As DevExpress.XtraBars.Ribbon.GalleryItem
        Public Property NewItemLink As DevExpress.XtraBars.BarItemLink
        Public Property ModifyItemLink As DevExpress.XtraBars.BarItemLink
        Public Property DeleteItemLink As DevExpress.XtraBars.BarItemLink
        Public Property PopupGallery As Object
    End Class
    Public Class HomeRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class IllustrationsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class IncreaseIndentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertBookmarkItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertFloatingPictureItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertHyperlinkItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertPictureItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class InsertSymbolItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTableColumnToLeftItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTableColumnToRightItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTableItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTableRowAboveItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class InsertTableRowBelowItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class LinksRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class MakeTextLowerCaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MakeTextUpperCaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class MergeTableCellsItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PageBackgroundRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PageLayoutRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class ParagraphRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class PasteItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class PasteSpecialItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RedoItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RemoveSpacingAfterParagraphItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RemoveSpacingBeforeParagraphItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ReplaceItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ResetTableCellsAllBordersItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RtlDecreaseIndentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RtlIncreaseIndentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RtlToggleBulletedListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RtlToggleMultiLevelListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class RtlToggleNumberingListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SelectTableCellItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SelectTableColumnItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SelectTableElementsItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class SelectTableItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SelectTableRowItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetDoubleParagraphSpacingItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectBehindTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectBottomCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectBottomLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectBottomRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectInFrontOfTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectInlineTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectMiddleCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectMiddleLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectMiddleRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectSquareTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectThroughTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectTightTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectTopAndBottomTextWrapTypeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectTopCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectTopLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetFloatingObjectTopRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetSesquialteralParagraphSpacingItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SetSingleParagraphSpacingItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowDeleteTableCellsFormItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowLineSpacingFormItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowSplitTableCellsForm : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowTableOptionsFormItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ShowTablePropertiesFormItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class SplitTableItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class StylesRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class SymbolsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableAlignmentRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableCellSizeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableDesignRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class TableDrawBordersRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableLayoutRibbonPage : Inherits DevExpress.XtraBars.Ribbon.RibbonPage : End Class
    Public Class TableMergeRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableRowsAndColumnsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableStyleOptionsRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableStylesRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TableTableRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class TablesRibbonPageGroup : Inherits DevExpress.XtraBars.Ribbon.RibbonPageGroup : End Class
    Public Class ToggleBandedColumnsItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleBandedRowsItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleBulletedListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFirstColumnItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleFirstRowItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleFontBoldItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontDoubleStrikeoutItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontDoubleUnderlineItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontItalicItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontStrikeoutItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontSubscriptItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontSuperscriptItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleFontUnderlineItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleLastColumnItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleLastRowItem : Inherits DevExpress.XtraBars.BarCheckItem : End Class
    Public Class ToggleMultiLevelListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleNumberingListItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentArabicJustifyGroupItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ToggleParagraphAlignmentArabicJustifyItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentCenterItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentDistributeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentJustifyHighItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentJustifyItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentJustifyLowItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentJustifyMediumItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentLeftItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentRightItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphAlignmentThaiDistributeItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphLeftToRightItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleParagraphRightToLeftItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleShowTableGridLinesItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleShowWhitespaceItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableAutoFitContentsItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableAutoFitItem : Inherits DevExpress.XtraBars.BarSubItem : End Class
    Public Class ToggleTableAutoFitWindowItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsAllBordersItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomCenterRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomCenterRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomLeftRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomLeftRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomRightRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsBottomRightRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsInsideBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsInsideHorizontalBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsInsideVerticalBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsLeftBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleCenterRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleCenterRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleLeftRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleLeftRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleRightRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsMiddleRightRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsOutsideBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsRightBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopBorderItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopCenterAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopCenterRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopCenterRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopLeftAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopLeftRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopLeftRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopRightAlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopRightRotate270AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableCellsTopRightRotate90AlignmentItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTableFixedColumnWidthItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class ToggleTextCaseItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class UndoItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    Public Class WatermarkItem : Inherits DevExpress.XtraBars.BarButtonItem : End Class
    ''' <summary>
    ''' Setting Control and filling BarItems links nothing, and BeginInit and EndInit are empty. In
    ''' DevExpress, the controller connects each of its bar items to the matching command of the
    ''' control.
    ''' </summary>
    Public Class RichEditBarController
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize
        Public Sub New()
        End Sub
        Public Sub New(container As System.ComponentModel.IContainer)
            container?.Add(Me)
        End Sub
        Public ReadOnly Property BarItems As New List(Of DevExpress.XtraBars.BarItem)
        Public Property Control As RichEditControl
        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class RepositoryItemFontEditRichEdit
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemFontEdit
    End Class
End Namespace
