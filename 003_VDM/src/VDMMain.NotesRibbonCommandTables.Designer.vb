Partial Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    Friend WithEvents ToggleParagraphAlignmentThaiDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentThaiDistributeItem
    Friend WithEvents BarButtonGroup7 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ChangeParagraphLineSpacingItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphLineSpacingItem
    Friend WithEvents SetSingleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSingleParagraphSpacingItem
    Friend WithEvents SetSesquialteralParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetSesquialteralParagraphSpacingItem
    Friend WithEvents SetDoubleParagraphSpacingItem1 As DevExpress.XtraRichEdit.UI.SetDoubleParagraphSpacingItem
    Friend WithEvents ShowLineSpacingFormItem1 As DevExpress.XtraRichEdit.UI.ShowLineSpacingFormItem
    Friend WithEvents AddSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingBeforeParagraphItem
    Friend WithEvents RemoveSpacingBeforeParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingBeforeParagraphItem
    Friend WithEvents AddSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.AddSpacingAfterParagraphItem
    Friend WithEvents RemoveSpacingAfterParagraphItem1 As DevExpress.XtraRichEdit.UI.RemoveSpacingAfterParagraphItem
    Friend WithEvents ChangeParagraphBackColorItem1 As DevExpress.XtraRichEdit.UI.ChangeParagraphBackColorItem
    Friend WithEvents FindItem1 As DevExpress.XtraRichEdit.UI.FindItem
    Friend WithEvents ReplaceItem1 As DevExpress.XtraRichEdit.UI.ReplaceItem
    Friend WithEvents RbnPageCatNotes As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents RbnPageNotes As DevExpress.XtraBars.Ribbon.RibbonPage
    Friend WithEvents ClipboardRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup
    Friend WithEvents FontRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.FontRibbonPageGroup
    Friend WithEvents ParagraphRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup
    Friend WithEvents EditingRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup
    Friend WithEvents RichEditBarController1 As DevExpress.XtraRichEdit.UI.RichEditBarController
    Friend WithEvents SplitContainerDrillDown As DevExpress.XtraEditors.SplitContainerControl
    Friend WithEvents GridControlDeepSeeDrillDown As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridView8 As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents CardView5 As DevExpress.XtraGrid.Views.Card.CardView
    Friend WithEvents AddDBFileTextSubMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnAddDatabaseFileFixedWidth As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnAddDatabaseFileTextTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents LblNullValueText As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtNullValueText As DevExpress.XtraEditors.TextEdit
    Friend WithEvents TemplateTypesSubMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnSaveTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFACSTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCustomTemplate As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RbnPageCategoryCalendar As DevExpress.XtraBars.Ribbon.RibbonPageCategory
    Friend WithEvents SVGCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents BtnAddCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PopupMenu1 As DevExpress.XtraBars.PopupMenu
    Friend WithEvents PMCommandTables As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnRenameCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnEditCommandTableDescription As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDeleteDatabase As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnImportCommandTable As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnLoadSelection As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents NavPageASSettings As DevExpress.XtraBars.Navigation.NavigationPage
    Friend WithEvents ASScheduler As DevExpress.XtraScheduler.SchedulerControl
End Class
