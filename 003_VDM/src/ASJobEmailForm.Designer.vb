<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class ASJobEmailForm
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ASJobEmailForm))
        Dim ReduceOperation1 As DevExpress.XtraBars.Ribbon.ReduceOperation = New DevExpress.XtraBars.Ribbon.ReduceOperation()
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.RibbonStatusBar1 = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.RibbonControl1 = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.PasteItem1 = New DevExpress.XtraRichEdit.UI.PasteItem()
        Me.CutItem1 = New DevExpress.XtraRichEdit.UI.CutItem()
        Me.CopyItem1 = New DevExpress.XtraRichEdit.UI.CopyItem()
        Me.PasteSpecialItem1 = New DevExpress.XtraRichEdit.UI.PasteSpecialItem()
        Me.BarButtonGroup1 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ChangeFontNameItem1 = New DevExpress.XtraRichEdit.UI.ChangeFontNameItem()
        Me.RepositoryItemFontEditRichEdit1 = New DevExpress.XtraRichEdit.UI.RepositoryItemFontEditRichEdit()
        Me.ChangeFontSizeItem1 = New DevExpress.XtraRichEdit.UI.ChangeFontSizeItem()
        Me.RepositoryItemRichEditFontSizeEdit1 = New DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit()
        Me.TxtBody = New DevExpress.XtraRichEdit.RichEditControl()
        Me.FontSizeIncreaseItem1 = New DevExpress.XtraRichEdit.UI.FontSizeIncreaseItem()
        Me.FontSizeDecreaseItem1 = New DevExpress.XtraRichEdit.UI.FontSizeDecreaseItem()
        Me.BarButtonGroup2 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ToggleFontBoldItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontBoldItem()
        Me.ToggleFontItalicItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontItalicItem()
        Me.ToggleFontUnderlineItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontUnderlineItem()
        Me.ToggleFontDoubleUnderlineItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontDoubleUnderlineItem()
        Me.ToggleFontStrikeoutItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontStrikeoutItem()
        Me.ToggleFontDoubleStrikeoutItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontDoubleStrikeoutItem()
        Me.ToggleFontSuperscriptItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontSuperscriptItem()
        Me.ToggleFontSubscriptItem1 = New DevExpress.XtraRichEdit.UI.ToggleFontSubscriptItem()
        Me.BarButtonGroup3 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ChangeFontColorItem1 = New DevExpress.XtraRichEdit.UI.ChangeFontColorItem()
        Me.ChangeFontHighlightColorItem1 = New DevExpress.XtraRichEdit.UI.ChangeFontHighlightColorItem()
        Me.ChangeTextCaseItem1 = New DevExpress.XtraRichEdit.UI.ChangeTextCaseItem()
        Me.MakeTextUpperCaseItem1 = New DevExpress.XtraRichEdit.UI.MakeTextUpperCaseItem()
        Me.MakeTextLowerCaseItem1 = New DevExpress.XtraRichEdit.UI.MakeTextLowerCaseItem()
        Me.CapitalizeEachWordCaseItem1 = New DevExpress.XtraRichEdit.UI.CapitalizeEachWordCaseItem()
        Me.ToggleTextCaseItem1 = New DevExpress.XtraRichEdit.UI.ToggleTextCaseItem()
        Me.ClearFormattingItem1 = New DevExpress.XtraRichEdit.UI.ClearFormattingItem()
        Me.BarButtonGroup4 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ToggleBulletedListItem1 = New DevExpress.XtraRichEdit.UI.ToggleBulletedListItem()
        Me.ToggleNumberingListItem1 = New DevExpress.XtraRichEdit.UI.ToggleNumberingListItem()
        Me.ToggleMultiLevelListItem1 = New DevExpress.XtraRichEdit.UI.ToggleMultiLevelListItem()
        Me.RtlToggleBulletedListItem1 = New DevExpress.XtraRichEdit.UI.RtlToggleBulletedListItem()
        Me.RtlToggleNumberingListItem1 = New DevExpress.XtraRichEdit.UI.RtlToggleNumberingListItem()
        Me.RtlToggleMultiLevelListItem1 = New DevExpress.XtraRichEdit.UI.RtlToggleMultiLevelListItem()
        Me.BarButtonGroup5 = New DevExpress.XtraBars.BarButtonGroup()
        Me.DecreaseIndentItem1 = New DevExpress.XtraRichEdit.UI.DecreaseIndentItem()
        Me.IncreaseIndentItem1 = New DevExpress.XtraRichEdit.UI.IncreaseIndentItem()
        Me.RtlDecreaseIndentItem1 = New DevExpress.XtraRichEdit.UI.RtlDecreaseIndentItem()
        Me.RtlIncreaseIndentItem1 = New DevExpress.XtraRichEdit.UI.RtlIncreaseIndentItem()
        Me.ToggleParagraphLeftToRightItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphLeftToRightItem()
        Me.ToggleParagraphRightToLeftItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphRightToLeftItem()
        Me.ToggleShowWhitespaceItem1 = New DevExpress.XtraRichEdit.UI.ToggleShowWhitespaceItem()
        Me.BarButtonGroup6 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ToggleParagraphAlignmentLeftItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentLeftItem()
        Me.ToggleParagraphAlignmentCenterItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentCenterItem()
        Me.ToggleParagraphAlignmentRightItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentRightItem()
        Me.ToggleParagraphAlignmentJustifyItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyItem()
        Me.ToggleParagraphAlignmentArabicJustifyGroupItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyGroupItem()
        Me.ToggleParagraphAlignmentArabicJustifyItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyItem()
        Me.ToggleParagraphAlignmentJustifyLowItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyLowItem()
        Me.ToggleParagraphAlignmentJustifyMediumItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyMediumItem()
        Me.ToggleParagraphAlignmentJustifyHighItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyHighItem()
        Me.ToggleParagraphAlignmentDistributeItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentDistributeItem()
        Me.ToggleParagraphAlignmentThaiDistributeItem1 = New DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentThaiDistributeItem()
        Me.BarButtonGroup7 = New DevExpress.XtraBars.BarButtonGroup()
        Me.ChangeParagraphLineSpacingItem1 = New DevExpress.XtraRichEdit.UI.ChangeParagraphLineSpacingItem()
        Me.SetSingleParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetSingleParagraphSpacingItem()
        Me.SetSesquialteralParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetSesquialteralParagraphSpacingItem()
        Me.SetDoubleParagraphSpacingItem1 = New DevExpress.XtraRichEdit.UI.SetDoubleParagraphSpacingItem()
        Me.ShowLineSpacingFormItem1 = New DevExpress.XtraRichEdit.UI.ShowLineSpacingFormItem()
        Me.AddSpacingBeforeParagraphItem1 = New DevExpress.XtraRichEdit.UI.AddSpacingBeforeParagraphItem()
        Me.RemoveSpacingBeforeParagraphItem1 = New DevExpress.XtraRichEdit.UI.RemoveSpacingBeforeParagraphItem()
        Me.AddSpacingAfterParagraphItem1 = New DevExpress.XtraRichEdit.UI.AddSpacingAfterParagraphItem()
        Me.RemoveSpacingAfterParagraphItem1 = New DevExpress.XtraRichEdit.UI.RemoveSpacingAfterParagraphItem()
        Me.ChangeParagraphBackColorItem1 = New DevExpress.XtraRichEdit.UI.ChangeParagraphBackColorItem()
        Me.FindItem1 = New DevExpress.XtraRichEdit.UI.FindItem()
        Me.ReplaceItem1 = New DevExpress.XtraRichEdit.UI.ReplaceItem()
        Me.BtnSave = New DevExpress.XtraBars.BarButtonItem()
        Me.HomeRibbonPage1 = New DevExpress.XtraRichEdit.UI.HomeRibbonPage()
        Me.ClipboardRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup()
        Me.FontRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.FontRibbonPageGroup()
        Me.ParagraphRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup()
        Me.EditingRibbonPageGroup1 = New DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup()
        Me.GroupControl2 = New DevExpress.XtraEditors.GroupControl()
        Me.GroupControl1 = New DevExpress.XtraEditors.GroupControl()
        Me.TokenEditCC = New DevExpress.XtraEditors.TokenEdit()
        Me.TokenEditTo = New DevExpress.XtraEditors.TokenEdit()
        Me.CmbEmailDeliveryProfile = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.LblSubject = New DevExpress.XtraEditors.LabelControl()
        Me.ToggleEnableEmail = New DevExpress.XtraEditors.ToggleSwitch()
        Me.TxtSubject = New DevExpress.XtraEditors.TextEdit()
        Me.LblTo = New DevExpress.XtraEditors.LabelControl()
        Me.LblCC = New DevExpress.XtraEditors.LabelControl()
        Me.RichEditBarController1 = New DevExpress.XtraRichEdit.UI.RichEditBarController(Me.components)
        Me.ToggleEnableAnalysis = New DevExpress.XtraEditors.ToggleSwitch()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemFontEditRichEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemRichEditFontSizeEdit1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl2.SuspendLayout()
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupControl1.SuspendLayout()
        CType(Me.TokenEditCC.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TokenEditTo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbEmailDeliveryProfile.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToggleEnableEmail.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TxtSubject.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RichEditBarController1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToggleEnableAnalysis.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.RibbonStatusBar1)
        Me.PanelControl1.Controls.Add(Me.GroupControl2)
        Me.PanelControl1.Controls.Add(Me.GroupControl1)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelControl1.Location = New System.Drawing.Point(0, 158)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(1179, 794)
        Me.PanelControl1.TabIndex = 0
        '
        'RibbonStatusBar1
        '
        Me.RibbonStatusBar1.Location = New System.Drawing.Point(2, 765)
        Me.RibbonStatusBar1.Name = "RibbonStatusBar1"
        Me.RibbonStatusBar1.Ribbon = Me.RibbonControl1
        Me.RibbonStatusBar1.Size = New System.Drawing.Size(1175, 27)
        '
        'RibbonControl1
        '
        Me.RibbonControl1.ExpandCollapseItem.Id = 0
        Me.RibbonControl1.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl1.ExpandCollapseItem, Me.PasteItem1, Me.CutItem1, Me.CopyItem1, Me.PasteSpecialItem1, Me.BarButtonGroup1, Me.ChangeFontNameItem1, Me.ChangeFontSizeItem1, Me.FontSizeIncreaseItem1, Me.FontSizeDecreaseItem1, Me.BarButtonGroup2, Me.ToggleFontBoldItem1, Me.ToggleFontItalicItem1, Me.ToggleFontUnderlineItem1, Me.ToggleFontDoubleUnderlineItem1, Me.ToggleFontStrikeoutItem1, Me.ToggleFontDoubleStrikeoutItem1, Me.ToggleFontSuperscriptItem1, Me.ToggleFontSubscriptItem1, Me.BarButtonGroup3, Me.ChangeFontColorItem1, Me.ChangeFontHighlightColorItem1, Me.ChangeTextCaseItem1, Me.MakeTextUpperCaseItem1, Me.MakeTextLowerCaseItem1, Me.CapitalizeEachWordCaseItem1, Me.ToggleTextCaseItem1, Me.ClearFormattingItem1, Me.BarButtonGroup4, Me.ToggleBulletedListItem1, Me.ToggleNumberingListItem1, Me.ToggleMultiLevelListItem1, Me.BarButtonGroup5, Me.DecreaseIndentItem1, Me.IncreaseIndentItem1, Me.RtlToggleBulletedListItem1, Me.RtlToggleNumberingListItem1, Me.RtlToggleMultiLevelListItem1, Me.RtlDecreaseIndentItem1, Me.RtlIncreaseIndentItem1, Me.ToggleParagraphLeftToRightItem1, Me.ToggleParagraphRightToLeftItem1, Me.BarButtonGroup6, Me.ToggleParagraphAlignmentLeftItem1, Me.ToggleParagraphAlignmentCenterItem1, Me.ToggleParagraphAlignmentRightItem1, Me.ToggleParagraphAlignmentJustifyItem1, Me.ToggleParagraphAlignmentArabicJustifyGroupItem1, Me.ToggleParagraphAlignmentArabicJustifyItem1, Me.ToggleParagraphAlignmentJustifyLowItem1, Me.ToggleParagraphAlignmentJustifyMediumItem1, Me.ToggleParagraphAlignmentJustifyHighItem1, Me.ToggleParagraphAlignmentDistributeItem1, Me.ToggleParagraphAlignmentThaiDistributeItem1, Me.ToggleShowWhitespaceItem1, Me.BarButtonGroup7, Me.ChangeParagraphLineSpacingItem1, Me.SetSingleParagraphSpacingItem1, Me.SetSesquialteralParagraphSpacingItem1, Me.SetDoubleParagraphSpacingItem1, Me.ShowLineSpacingFormItem1, Me.AddSpacingBeforeParagraphItem1, Me.RemoveSpacingBeforeParagraphItem1, Me.AddSpacingAfterParagraphItem1, Me.RemoveSpacingAfterParagraphItem1, Me.ChangeParagraphBackColorItem1, Me.FindItem1, Me.ReplaceItem1, Me.BtnSave})
        Me.RibbonControl1.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl1.MaxItemId = 70
        Me.RibbonControl1.Name = "RibbonControl1"
        Me.RibbonControl1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.HomeRibbonPage1})
        Me.RibbonControl1.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemFontEditRichEdit1, Me.RepositoryItemRichEditFontSizeEdit1})
        Me.RibbonControl1.ShowApplicationButton = DevExpress.Utils.DefaultBoolean.False
        Me.RibbonControl1.ShowToolbarCustomizeItem = False
        Me.RibbonControl1.Size = New System.Drawing.Size(1179, 158)
        Me.RibbonControl1.StatusBar = Me.RibbonStatusBar1
        Me.RibbonControl1.Toolbar.ShowCustomizeItem = False
        Me.RibbonControl1.ToolbarLocation = DevExpress.XtraBars.Ribbon.RibbonQuickAccessToolbarLocation.Hidden
        '
        'PasteItem1
        '
        Me.PasteItem1.Id = 8
        Me.PasteItem1.Name = "PasteItem1"
        '
        'CutItem1
        '
        Me.CutItem1.Id = 9
        Me.CutItem1.Name = "CutItem1"
        '
        'CopyItem1
        '
        Me.CopyItem1.Id = 10
        Me.CopyItem1.Name = "CopyItem1"
        '
        'PasteSpecialItem1
        '
        Me.PasteSpecialItem1.Id = 11
        Me.PasteSpecialItem1.Name = "PasteSpecialItem1"
        '
        'BarButtonGroup1
        '
        Me.BarButtonGroup1.Id = 1
        Me.BarButtonGroup1.ItemLinks.Add(Me.ChangeFontNameItem1, "FF")
        Me.BarButtonGroup1.ItemLinks.Add(Me.ChangeFontSizeItem1)
        Me.BarButtonGroup1.ItemLinks.Add(Me.FontSizeIncreaseItem1, "FG")
        Me.BarButtonGroup1.ItemLinks.Add(Me.FontSizeDecreaseItem1, "FK")
        Me.BarButtonGroup1.Name = "BarButtonGroup1"
        Me.BarButtonGroup1.Tag = "{97BBE334-159B-44d9-A168-0411957565E8}"
        '
        'ChangeFontNameItem1
        '
        Me.ChangeFontNameItem1.Edit = Me.RepositoryItemFontEditRichEdit1
        Me.ChangeFontNameItem1.Id = 12
        Me.ChangeFontNameItem1.Name = "ChangeFontNameItem1"
        '
        'RepositoryItemFontEditRichEdit1
        '
        Me.RepositoryItemFontEditRichEdit1.AutoHeight = False
        Me.RepositoryItemFontEditRichEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemFontEditRichEdit1.Name = "RepositoryItemFontEditRichEdit1"
        '
        'ChangeFontSizeItem1
        '
        Me.ChangeFontSizeItem1.Edit = Me.RepositoryItemRichEditFontSizeEdit1
        Me.ChangeFontSizeItem1.Id = 13
        Me.ChangeFontSizeItem1.Name = "ChangeFontSizeItem1"
        '
        'RepositoryItemRichEditFontSizeEdit1
        '
        Me.RepositoryItemRichEditFontSizeEdit1.AutoHeight = False
        Me.RepositoryItemRichEditFontSizeEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemRichEditFontSizeEdit1.Control = Me.TxtBody
        Me.RepositoryItemRichEditFontSizeEdit1.Name = "RepositoryItemRichEditFontSizeEdit1"
        '
        'TxtBody
        '
        Me.TxtBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TxtBody.Location = New System.Drawing.Point(2, 23)
        Me.TxtBody.MenuManager = Me.RibbonControl1
        Me.TxtBody.Name = "TxtBody"
        Me.TxtBody.Options.DocumentSaveOptions.CurrentFormat = DevExpress.XtraRichEdit.DocumentFormat.PlainText
        Me.TxtBody.Size = New System.Drawing.Size(1171, 566)
        Me.TxtBody.TabIndex = 0
        '
        'FontSizeIncreaseItem1
        '
        Me.FontSizeIncreaseItem1.Id = 14
        Me.FontSizeIncreaseItem1.Name = "FontSizeIncreaseItem1"
        '
        'FontSizeDecreaseItem1
        '
        Me.FontSizeDecreaseItem1.Id = 15
        Me.FontSizeDecreaseItem1.Name = "FontSizeDecreaseItem1"
        '
        'BarButtonGroup2
        '
        Me.BarButtonGroup2.Id = 2
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontBoldItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontItalicItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontUnderlineItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontDoubleUnderlineItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontStrikeoutItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontDoubleStrikeoutItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontSuperscriptItem1)
        Me.BarButtonGroup2.ItemLinks.Add(Me.ToggleFontSubscriptItem1)
        Me.BarButtonGroup2.Name = "BarButtonGroup2"
        Me.BarButtonGroup2.Tag = "{433DA7F0-03E2-4650-9DB5-66DD92D16E39}"
        '
        'ToggleFontBoldItem1
        '
        Me.ToggleFontBoldItem1.Id = 16
        Me.ToggleFontBoldItem1.Name = "ToggleFontBoldItem1"
        '
        'ToggleFontItalicItem1
        '
        Me.ToggleFontItalicItem1.Id = 17
        Me.ToggleFontItalicItem1.Name = "ToggleFontItalicItem1"
        '
        'ToggleFontUnderlineItem1
        '
        Me.ToggleFontUnderlineItem1.Id = 18
        Me.ToggleFontUnderlineItem1.Name = "ToggleFontUnderlineItem1"
        '
        'ToggleFontDoubleUnderlineItem1
        '
        Me.ToggleFontDoubleUnderlineItem1.Id = 19
        Me.ToggleFontDoubleUnderlineItem1.Name = "ToggleFontDoubleUnderlineItem1"
        '
        'ToggleFontStrikeoutItem1
        '
        Me.ToggleFontStrikeoutItem1.Id = 20
        Me.ToggleFontStrikeoutItem1.Name = "ToggleFontStrikeoutItem1"
        '
        'ToggleFontDoubleStrikeoutItem1
        '
        Me.ToggleFontDoubleStrikeoutItem1.Id = 21
        Me.ToggleFontDoubleStrikeoutItem1.Name = "ToggleFontDoubleStrikeoutItem1"
        '
        'ToggleFontSuperscriptItem1
        '
        Me.ToggleFontSuperscriptItem1.Id = 22
        Me.ToggleFontSuperscriptItem1.Name = "ToggleFontSuperscriptItem1"
        '
        'ToggleFontSubscriptItem1
        '
        Me.ToggleFontSubscriptItem1.Id = 23
        Me.ToggleFontSubscriptItem1.Name = "ToggleFontSubscriptItem1"
        '
        'BarButtonGroup3
        '
        Me.BarButtonGroup3.Id = 3
        Me.BarButtonGroup3.ItemLinks.Add(Me.ChangeFontColorItem1, "FC")
        Me.BarButtonGroup3.ItemLinks.Add(Me.ChangeFontHighlightColorItem1, "I")
        Me.BarButtonGroup3.Name = "BarButtonGroup3"
        Me.BarButtonGroup3.Tag = "{DF8C5334-EDE3-47c9-A42C-FE9A9247E180}"
        '
        'ChangeFontColorItem1
        '
        Me.ChangeFontColorItem1.Id = 24
        Me.ChangeFontColorItem1.Name = "ChangeFontColorItem1"
        '
        'ChangeFontHighlightColorItem1
        '
        Me.ChangeFontHighlightColorItem1.Id = 25
        Me.ChangeFontHighlightColorItem1.Name = "ChangeFontHighlightColorItem1"
        '
        'ChangeTextCaseItem1
        '
        Me.ChangeTextCaseItem1.Id = 26
        Me.ChangeTextCaseItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.MakeTextUpperCaseItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.MakeTextLowerCaseItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.CapitalizeEachWordCaseItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.ToggleTextCaseItem1)})
        Me.ChangeTextCaseItem1.Name = "ChangeTextCaseItem1"
        '
        'MakeTextUpperCaseItem1
        '
        Me.MakeTextUpperCaseItem1.Id = 27
        Me.MakeTextUpperCaseItem1.Name = "MakeTextUpperCaseItem1"
        '
        'MakeTextLowerCaseItem1
        '
        Me.MakeTextLowerCaseItem1.Id = 28
        Me.MakeTextLowerCaseItem1.Name = "MakeTextLowerCaseItem1"
        '
        'CapitalizeEachWordCaseItem1
        '
        Me.CapitalizeEachWordCaseItem1.Id = 29
        Me.CapitalizeEachWordCaseItem1.Name = "CapitalizeEachWordCaseItem1"
        '
        'ToggleTextCaseItem1
        '
        Me.ToggleTextCaseItem1.Id = 30
        Me.ToggleTextCaseItem1.Name = "ToggleTextCaseItem1"
        '
        'ClearFormattingItem1
        '
        Me.ClearFormattingItem1.Id = 31
        Me.ClearFormattingItem1.Name = "ClearFormattingItem1"
        '
        'BarButtonGroup4
        '
        Me.BarButtonGroup4.Id = 4
        Me.BarButtonGroup4.ItemLinks.Add(Me.ToggleBulletedListItem1, "U")
        Me.BarButtonGroup4.ItemLinks.Add(Me.ToggleNumberingListItem1, "N")
        Me.BarButtonGroup4.ItemLinks.Add(Me.ToggleMultiLevelListItem1, "M")
        Me.BarButtonGroup4.ItemLinks.Add(Me.RtlToggleBulletedListItem1, "U")
        Me.BarButtonGroup4.ItemLinks.Add(Me.RtlToggleNumberingListItem1, "N")
        Me.BarButtonGroup4.ItemLinks.Add(Me.RtlToggleMultiLevelListItem1, "M")
        Me.BarButtonGroup4.Name = "BarButtonGroup4"
        Me.BarButtonGroup4.Tag = "{0B3A7A43-3079-4ce0-83A8-3789F5F6DC9F}"
        '
        'ToggleBulletedListItem1
        '
        Me.ToggleBulletedListItem1.Id = 32
        Me.ToggleBulletedListItem1.Name = "ToggleBulletedListItem1"
        '
        'ToggleNumberingListItem1
        '
        Me.ToggleNumberingListItem1.Id = 33
        Me.ToggleNumberingListItem1.Name = "ToggleNumberingListItem1"
        '
        'ToggleMultiLevelListItem1
        '
        Me.ToggleMultiLevelListItem1.Id = 34
        Me.ToggleMultiLevelListItem1.Name = "ToggleMultiLevelListItem1"
        '
        'RtlToggleBulletedListItem1
        '
        Me.RtlToggleBulletedListItem1.Id = 37
        Me.RtlToggleBulletedListItem1.Name = "RtlToggleBulletedListItem1"
        '
        'RtlToggleNumberingListItem1
        '
        Me.RtlToggleNumberingListItem1.Id = 38
        Me.RtlToggleNumberingListItem1.Name = "RtlToggleNumberingListItem1"
        '
        'RtlToggleMultiLevelListItem1
        '
        Me.RtlToggleMultiLevelListItem1.Id = 39
        Me.RtlToggleMultiLevelListItem1.Name = "RtlToggleMultiLevelListItem1"
        '
        'BarButtonGroup5
        '
        Me.BarButtonGroup5.Id = 5
        Me.BarButtonGroup5.ItemLinks.Add(Me.DecreaseIndentItem1, "AO")
        Me.BarButtonGroup5.ItemLinks.Add(Me.IncreaseIndentItem1, "AI")
        Me.BarButtonGroup5.ItemLinks.Add(Me.RtlDecreaseIndentItem1, "AO")
        Me.BarButtonGroup5.ItemLinks.Add(Me.RtlIncreaseIndentItem1, "AI")
        Me.BarButtonGroup5.ItemLinks.Add(Me.ToggleParagraphLeftToRightItem1)
        Me.BarButtonGroup5.ItemLinks.Add(Me.ToggleParagraphRightToLeftItem1)
        Me.BarButtonGroup5.ItemLinks.Add(Me.ToggleShowWhitespaceItem1)
        Me.BarButtonGroup5.Name = "BarButtonGroup5"
        Me.BarButtonGroup5.Tag = "{4747D5AB-2BEB-4ea6-9A1D-8E4FB36F1B40}"
        '
        'DecreaseIndentItem1
        '
        Me.DecreaseIndentItem1.Id = 35
        Me.DecreaseIndentItem1.Name = "DecreaseIndentItem1"
        '
        'IncreaseIndentItem1
        '
        Me.IncreaseIndentItem1.Id = 36
        Me.IncreaseIndentItem1.Name = "IncreaseIndentItem1"
        '
        'RtlDecreaseIndentItem1
        '
        Me.RtlDecreaseIndentItem1.Id = 40
        Me.RtlDecreaseIndentItem1.Name = "RtlDecreaseIndentItem1"
        '
        'RtlIncreaseIndentItem1
        '
        Me.RtlIncreaseIndentItem1.Id = 41
        Me.RtlIncreaseIndentItem1.Name = "RtlIncreaseIndentItem1"
        '
        'ToggleParagraphLeftToRightItem1
        '
        Me.ToggleParagraphLeftToRightItem1.Id = 42
        Me.ToggleParagraphLeftToRightItem1.Name = "ToggleParagraphLeftToRightItem1"
        '
        'ToggleParagraphRightToLeftItem1
        '
        Me.ToggleParagraphRightToLeftItem1.Id = 43
        Me.ToggleParagraphRightToLeftItem1.Name = "ToggleParagraphRightToLeftItem1"
        '
        'ToggleShowWhitespaceItem1
        '
        Me.ToggleShowWhitespaceItem1.Id = 55
        Me.ToggleShowWhitespaceItem1.Name = "ToggleShowWhitespaceItem1"
        '
        'BarButtonGroup6
        '
        Me.BarButtonGroup6.Id = 6
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentLeftItem1, "AL")
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentCenterItem1, "AC")
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentRightItem1, "AR")
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentJustifyItem1, "AJ")
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentArabicJustifyGroupItem1)
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentDistributeItem1)
        Me.BarButtonGroup6.ItemLinks.Add(Me.ToggleParagraphAlignmentThaiDistributeItem1)
        Me.BarButtonGroup6.Name = "BarButtonGroup6"
        Me.BarButtonGroup6.Tag = "{8E89E775-996E-49a0-AADA-DE338E34732E}"
        '
        'ToggleParagraphAlignmentLeftItem1
        '
        Me.ToggleParagraphAlignmentLeftItem1.Id = 44
        Me.ToggleParagraphAlignmentLeftItem1.Name = "ToggleParagraphAlignmentLeftItem1"
        '
        'ToggleParagraphAlignmentCenterItem1
        '
        Me.ToggleParagraphAlignmentCenterItem1.Id = 45
        Me.ToggleParagraphAlignmentCenterItem1.Name = "ToggleParagraphAlignmentCenterItem1"
        '
        'ToggleParagraphAlignmentRightItem1
        '
        Me.ToggleParagraphAlignmentRightItem1.Id = 46
        Me.ToggleParagraphAlignmentRightItem1.Name = "ToggleParagraphAlignmentRightItem1"
        '
        'ToggleParagraphAlignmentJustifyItem1
        '
        Me.ToggleParagraphAlignmentJustifyItem1.Id = 47
        Me.ToggleParagraphAlignmentJustifyItem1.Name = "ToggleParagraphAlignmentJustifyItem1"
        '
        'ToggleParagraphAlignmentArabicJustifyGroupItem1
        '
        Me.ToggleParagraphAlignmentArabicJustifyGroupItem1.Id = 48
        Me.ToggleParagraphAlignmentArabicJustifyGroupItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.ToggleParagraphAlignmentArabicJustifyItem1, "", False, True, True, 0, Nothing, DevExpress.XtraBars.BarItemPaintStyle.Standard, "AJ", ""), New DevExpress.XtraBars.LinkPersistInfo(Me.ToggleParagraphAlignmentJustifyLowItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.ToggleParagraphAlignmentJustifyMediumItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.ToggleParagraphAlignmentJustifyHighItem1)})
        Me.ToggleParagraphAlignmentArabicJustifyGroupItem1.Name = "ToggleParagraphAlignmentArabicJustifyGroupItem1"
        '
        'ToggleParagraphAlignmentArabicJustifyItem1
        '
        Me.ToggleParagraphAlignmentArabicJustifyItem1.Id = 49
        Me.ToggleParagraphAlignmentArabicJustifyItem1.Name = "ToggleParagraphAlignmentArabicJustifyItem1"
        '
        'ToggleParagraphAlignmentJustifyLowItem1
        '
        Me.ToggleParagraphAlignmentJustifyLowItem1.Id = 50
        Me.ToggleParagraphAlignmentJustifyLowItem1.Name = "ToggleParagraphAlignmentJustifyLowItem1"
        '
        'ToggleParagraphAlignmentJustifyMediumItem1
        '
        Me.ToggleParagraphAlignmentJustifyMediumItem1.Id = 51
        Me.ToggleParagraphAlignmentJustifyMediumItem1.Name = "ToggleParagraphAlignmentJustifyMediumItem1"
        '
        'ToggleParagraphAlignmentJustifyHighItem1
        '
        Me.ToggleParagraphAlignmentJustifyHighItem1.Id = 52
        Me.ToggleParagraphAlignmentJustifyHighItem1.Name = "ToggleParagraphAlignmentJustifyHighItem1"
        '
        'ToggleParagraphAlignmentDistributeItem1
        '
        Me.ToggleParagraphAlignmentDistributeItem1.Id = 53
        Me.ToggleParagraphAlignmentDistributeItem1.Name = "ToggleParagraphAlignmentDistributeItem1"
        '
        'ToggleParagraphAlignmentThaiDistributeItem1
        '
        Me.ToggleParagraphAlignmentThaiDistributeItem1.Id = 54
        Me.ToggleParagraphAlignmentThaiDistributeItem1.Name = "ToggleParagraphAlignmentThaiDistributeItem1"
        '
        'BarButtonGroup7
        '
        Me.BarButtonGroup7.Id = 7
        Me.BarButtonGroup7.ItemLinks.Add(Me.ChangeParagraphLineSpacingItem1, "K")
        Me.BarButtonGroup7.ItemLinks.Add(Me.ChangeParagraphBackColorItem1, "H")
        Me.BarButtonGroup7.Name = "BarButtonGroup7"
        Me.BarButtonGroup7.Tag = "{9A8DEAD8-3890-4857-A395-EC625FD02217}"
        '
        'ChangeParagraphLineSpacingItem1
        '
        Me.ChangeParagraphLineSpacingItem1.Id = 56
        Me.ChangeParagraphLineSpacingItem1.LinksPersistInfo.AddRange(New DevExpress.XtraBars.LinkPersistInfo() {New DevExpress.XtraBars.LinkPersistInfo(Me.SetSingleParagraphSpacingItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.SetSesquialteralParagraphSpacingItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.SetDoubleParagraphSpacingItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.ShowLineSpacingFormItem1), New DevExpress.XtraBars.LinkPersistInfo(DevExpress.XtraBars.BarLinkUserDefines.PaintStyle, Me.AddSpacingBeforeParagraphItem1, "", False, True, True, 0, Nothing, DevExpress.XtraBars.BarItemPaintStyle.Standard, "B", ""), New DevExpress.XtraBars.LinkPersistInfo(Me.RemoveSpacingBeforeParagraphItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.AddSpacingAfterParagraphItem1), New DevExpress.XtraBars.LinkPersistInfo(Me.RemoveSpacingAfterParagraphItem1)})
        Me.ChangeParagraphLineSpacingItem1.Name = "ChangeParagraphLineSpacingItem1"
        '
        'SetSingleParagraphSpacingItem1
        '
        Me.SetSingleParagraphSpacingItem1.Id = 57
        Me.SetSingleParagraphSpacingItem1.Name = "SetSingleParagraphSpacingItem1"
        '
        'SetSesquialteralParagraphSpacingItem1
        '
        Me.SetSesquialteralParagraphSpacingItem1.Id = 58
        Me.SetSesquialteralParagraphSpacingItem1.Name = "SetSesquialteralParagraphSpacingItem1"
        '
        'SetDoubleParagraphSpacingItem1
        '
        Me.SetDoubleParagraphSpacingItem1.Id = 59
        Me.SetDoubleParagraphSpacingItem1.Name = "SetDoubleParagraphSpacingItem1"
        '
        'ShowLineSpacingFormItem1
        '
        Me.ShowLineSpacingFormItem1.Id = 60
        Me.ShowLineSpacingFormItem1.Name = "ShowLineSpacingFormItem1"
        '
        'AddSpacingBeforeParagraphItem1
        '
        Me.AddSpacingBeforeParagraphItem1.Id = 61
        Me.AddSpacingBeforeParagraphItem1.Name = "AddSpacingBeforeParagraphItem1"
        '
        'RemoveSpacingBeforeParagraphItem1
        '
        Me.RemoveSpacingBeforeParagraphItem1.Id = 62
        Me.RemoveSpacingBeforeParagraphItem1.Name = "RemoveSpacingBeforeParagraphItem1"
        '
        'AddSpacingAfterParagraphItem1
        '
        Me.AddSpacingAfterParagraphItem1.Id = 63
        Me.AddSpacingAfterParagraphItem1.Name = "AddSpacingAfterParagraphItem1"
        '
        'RemoveSpacingAfterParagraphItem1
        '
        Me.RemoveSpacingAfterParagraphItem1.Id = 64
        Me.RemoveSpacingAfterParagraphItem1.Name = "RemoveSpacingAfterParagraphItem1"
        '
        'ChangeParagraphBackColorItem1
        '
        Me.ChangeParagraphBackColorItem1.Id = 65
        Me.ChangeParagraphBackColorItem1.Name = "ChangeParagraphBackColorItem1"
        '
        'FindItem1
        '
        Me.FindItem1.Id = 67
        Me.FindItem1.Name = "FindItem1"
        '
        'ReplaceItem1
        '
        Me.ReplaceItem1.Id = 68
        Me.ReplaceItem1.Name = "ReplaceItem1"
        '
        'BtnSave
        '
        Me.BtnSave.Caption = "Save and Close"
        Me.BtnSave.Id = 69
        Me.BtnSave.ImageOptions.SvgImage = CType(resources.GetObject("BtnSave.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        '
        'HomeRibbonPage1
        '
        Me.HomeRibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.ClipboardRibbonPageGroup1, Me.FontRibbonPageGroup1, Me.ParagraphRibbonPageGroup1, Me.EditingRibbonPageGroup1})
        Me.HomeRibbonPage1.Name = "HomeRibbonPage1"
        ReduceOperation1.Behavior = DevExpress.XtraBars.Ribbon.ReduceOperationBehavior.UntilAvailable
        ReduceOperation1.GroupName = Nothing
        ReduceOperation1.ItemLinkIndex = 0
        ReduceOperation1.ItemLinksCount = 0
        ReduceOperation1.Operation = DevExpress.XtraBars.Ribbon.ReduceOperationType.ButtonGroups
        Me.HomeRibbonPage1.ReduceOperations.Add(ReduceOperation1)
        '
        'ClipboardRibbonPageGroup1
        '
        Me.ClipboardRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.BtnSave)
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.PasteItem1, "V")
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.CutItem1, "X")
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.CopyItem1, "C")
        Me.ClipboardRibbonPageGroup1.ItemLinks.Add(Me.PasteSpecialItem1)
        Me.ClipboardRibbonPageGroup1.Name = "ClipboardRibbonPageGroup1"
        '
        'FontRibbonPageGroup1
        '
        Me.FontRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.True
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup1)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup2)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup3)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.ChangeTextCaseItem1)
        Me.FontRibbonPageGroup1.ItemLinks.Add(Me.ClearFormattingItem1, "E")
        Me.FontRibbonPageGroup1.Name = "FontRibbonPageGroup1"
        '
        'ParagraphRibbonPageGroup1
        '
        Me.ParagraphRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.True
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup4)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup5)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup6)
        Me.ParagraphRibbonPageGroup1.ItemLinks.Add(Me.BarButtonGroup7)
        Me.ParagraphRibbonPageGroup1.Name = "ParagraphRibbonPageGroup1"
        '
        'EditingRibbonPageGroup1
        '
        Me.EditingRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.FindItem1, "FD")
        Me.EditingRibbonPageGroup1.ItemLinks.Add(Me.ReplaceItem1, "R")
        Me.EditingRibbonPageGroup1.Name = "EditingRibbonPageGroup1"
        '
        'GroupControl2
        '
        Me.GroupControl2.Controls.Add(Me.TxtBody)
        Me.GroupControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupControl2.Location = New System.Drawing.Point(2, 180)
        Me.GroupControl2.Name = "GroupControl2"
        Me.GroupControl2.Padding = New System.Windows.Forms.Padding(0, 0, 0, 21)
        Me.GroupControl2.Size = New System.Drawing.Size(1175, 612)
        Me.GroupControl2.TabIndex = 42
        Me.GroupControl2.Text = "Body"
        '
        'GroupControl1
        '
        Me.GroupControl1.Controls.Add(Me.ToggleEnableAnalysis)
        Me.GroupControl1.Controls.Add(Me.TokenEditCC)
        Me.GroupControl1.Controls.Add(Me.TokenEditTo)
        Me.GroupControl1.Controls.Add(Me.CmbEmailDeliveryProfile)
        Me.GroupControl1.Controls.Add(Me.LabelControl1)
        Me.GroupControl1.Controls.Add(Me.LblSubject)
        Me.GroupControl1.Controls.Add(Me.ToggleEnableEmail)
        Me.GroupControl1.Controls.Add(Me.TxtSubject)
        Me.GroupControl1.Controls.Add(Me.LblTo)
        Me.GroupControl1.Controls.Add(Me.LblCC)
        Me.GroupControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.GroupControl1.Location = New System.Drawing.Point(2, 2)
        Me.GroupControl1.Name = "GroupControl1"
        Me.GroupControl1.Size = New System.Drawing.Size(1175, 178)
        Me.GroupControl1.TabIndex = 41
        Me.GroupControl1.Text = "Setup"
        '
        'TokenEditCC
        '
        Me.TokenEditCC.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TokenEditCC.Location = New System.Drawing.Point(73, 120)
        Me.TokenEditCC.MenuManager = Me.RibbonControl1
        Me.TokenEditCC.Name = "TokenEditCC"
        Me.TokenEditCC.Properties.AutoHeightMode = DevExpress.XtraEditors.TokenEditAutoHeightMode.RestrictedExpand
        Me.TokenEditCC.Properties.DeleteTokenOnGlyphClick = DevExpress.Utils.DefaultBoolean.True
        Me.TokenEditCC.Properties.EditMode = DevExpress.XtraEditors.TokenEditMode.Manual
        Me.TokenEditCC.Properties.Separators.AddRange(New String() {";", ",", " ;", "; ", " ", " ,", ", "})
        Me.TokenEditCC.Properties.ShowRemoveTokenButtons = True
        Me.TokenEditCC.Size = New System.Drawing.Size(1092, 20)
        Me.TokenEditCC.TabIndex = 3
        '
        'TokenEditTo
        '
        Me.TokenEditTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TokenEditTo.Location = New System.Drawing.Point(73, 90)
        Me.TokenEditTo.MenuManager = Me.RibbonControl1
        Me.TokenEditTo.Name = "TokenEditTo"
        Me.TokenEditTo.Properties.AutoHeightMode = DevExpress.XtraEditors.TokenEditAutoHeightMode.RestrictedExpand
        Me.TokenEditTo.Properties.DeleteTokenOnGlyphClick = DevExpress.Utils.DefaultBoolean.True
        Me.TokenEditTo.Properties.EditMode = DevExpress.XtraEditors.TokenEditMode.Manual
        Me.TokenEditTo.Properties.Separators.AddRange(New String() {";", ",", " ;", "; ", " ", " ,", ", "})
        Me.TokenEditTo.Properties.ShowRemoveTokenButtons = True
        Me.TokenEditTo.Size = New System.Drawing.Size(1092, 20)
        Me.TokenEditTo.TabIndex = 2
        '
        'CmbEmailDeliveryProfile
        '
        Me.CmbEmailDeliveryProfile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CmbEmailDeliveryProfile.Location = New System.Drawing.Point(73, 60)
        Me.CmbEmailDeliveryProfile.Name = "CmbEmailDeliveryProfile"
        Me.CmbEmailDeliveryProfile.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.CmbEmailDeliveryProfile.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.CmbEmailDeliveryProfile.Size = New System.Drawing.Size(1092, 20)
        Me.CmbEmailDeliveryProfile.TabIndex = 1
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(37, 62)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(30, 13)
        Me.LabelControl1.TabIndex = 39
        Me.LabelControl1.Text = "Profile"
        '
        'LblSubject
        '
        Me.LblSubject.Location = New System.Drawing.Point(31, 152)
        Me.LblSubject.Name = "LblSubject"
        Me.LblSubject.Size = New System.Drawing.Size(36, 13)
        Me.LblSubject.TabIndex = 34
        Me.LblSubject.Text = "Subject"
        '
        'ToggleEnableEmail
        '
        Me.ToggleEnableEmail.Location = New System.Drawing.Point(15, 30)
        Me.ToggleEnableEmail.Name = "ToggleEnableEmail"
        Me.ToggleEnableEmail.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.ToggleEnableEmail.Properties.OffText = "Send Email"
        Me.ToggleEnableEmail.Properties.OnText = "Send Email"
        Me.ToggleEnableEmail.Size = New System.Drawing.Size(112, 18)
        Me.ToggleEnableEmail.TabIndex = 0
        '
        'TxtSubject
        '
        Me.TxtSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtSubject.Location = New System.Drawing.Point(73, 150)
        Me.TxtSubject.Name = "TxtSubject"
        Me.TxtSubject.Size = New System.Drawing.Size(1092, 20)
        Me.TxtSubject.TabIndex = 4
        '
        'LblTo
        '
        Me.LblTo.Location = New System.Drawing.Point(55, 92)
        Me.LblTo.Name = "LblTo"
        Me.LblTo.Size = New System.Drawing.Size(12, 13)
        Me.LblTo.TabIndex = 35
        Me.LblTo.Text = "To"
        '
        'LblCC
        '
        Me.LblCC.Location = New System.Drawing.Point(53, 122)
        Me.LblCC.Name = "LblCC"
        Me.LblCC.Size = New System.Drawing.Size(14, 13)
        Me.LblCC.TabIndex = 36
        Me.LblCC.Text = "CC"
        '
        'RichEditBarController1
        '
        Me.RichEditBarController1.BarItems.Add(Me.PasteItem1)
        Me.RichEditBarController1.BarItems.Add(Me.CutItem1)
        Me.RichEditBarController1.BarItems.Add(Me.CopyItem1)
        Me.RichEditBarController1.BarItems.Add(Me.PasteSpecialItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeFontNameItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeFontSizeItem1)
        Me.RichEditBarController1.BarItems.Add(Me.FontSizeIncreaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.FontSizeDecreaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontBoldItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontItalicItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontUnderlineItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontDoubleUnderlineItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontStrikeoutItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontDoubleStrikeoutItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontSuperscriptItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleFontSubscriptItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeFontColorItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeFontHighlightColorItem1)
        Me.RichEditBarController1.BarItems.Add(Me.MakeTextUpperCaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.MakeTextLowerCaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.CapitalizeEachWordCaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleTextCaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeTextCaseItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ClearFormattingItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleBulletedListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleNumberingListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleMultiLevelListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.DecreaseIndentItem1)
        Me.RichEditBarController1.BarItems.Add(Me.IncreaseIndentItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RtlToggleBulletedListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RtlToggleNumberingListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RtlToggleMultiLevelListItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RtlDecreaseIndentItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RtlIncreaseIndentItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphLeftToRightItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphRightToLeftItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentLeftItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentCenterItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentRightItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentArabicJustifyItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyLowItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyMediumItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentJustifyHighItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentArabicJustifyGroupItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentDistributeItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleParagraphAlignmentThaiDistributeItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ToggleShowWhitespaceItem1)
        Me.RichEditBarController1.BarItems.Add(Me.SetSingleParagraphSpacingItem1)
        Me.RichEditBarController1.BarItems.Add(Me.SetSesquialteralParagraphSpacingItem1)
        Me.RichEditBarController1.BarItems.Add(Me.SetDoubleParagraphSpacingItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ShowLineSpacingFormItem1)
        Me.RichEditBarController1.BarItems.Add(Me.AddSpacingBeforeParagraphItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RemoveSpacingBeforeParagraphItem1)
        Me.RichEditBarController1.BarItems.Add(Me.AddSpacingAfterParagraphItem1)
        Me.RichEditBarController1.BarItems.Add(Me.RemoveSpacingAfterParagraphItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeParagraphLineSpacingItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ChangeParagraphBackColorItem1)
        Me.RichEditBarController1.BarItems.Add(Me.FindItem1)
        Me.RichEditBarController1.BarItems.Add(Me.ReplaceItem1)
        Me.RichEditBarController1.Control = Me.TxtBody
        '
        'ToggleEnableAnalysis
        '
        Me.ToggleEnableAnalysis.Location = New System.Drawing.Point(133, 30)
        Me.ToggleEnableAnalysis.Name = "ToggleEnableAnalysis"
        Me.ToggleEnableAnalysis.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.ToggleEnableAnalysis.Properties.OffText = "Bridgit Analysis"
        Me.ToggleEnableAnalysis.Properties.OnText = "Bridgit Analysis"
        Me.ToggleEnableAnalysis.Size = New System.Drawing.Size(135, 18)
        Me.ToggleEnableAnalysis.TabIndex = 40
        '
        'ASJobEmailForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1179, 952)
        Me.Controls.Add(Me.PanelControl1)
        Me.Controls.Add(Me.RibbonControl1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ASJobEmailForm"
        Me.Ribbon = Me.RibbonControl1
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar1
        Me.Text = "Job Email Setup"
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        CType(Me.RibbonControl1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemFontEditRichEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemRichEditFontSizeEdit1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GroupControl2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl2.ResumeLayout(False)
        CType(Me.GroupControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupControl1.ResumeLayout(False)
        Me.GroupControl1.PerformLayout()
        CType(Me.TokenEditCC.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TokenEditTo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbEmailDeliveryProfile.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToggleEnableEmail.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TxtSubject.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RichEditBarController1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToggleEnableAnalysis.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents LblCC As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblTo As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSubject As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblSubject As DevExpress.XtraEditors.LabelControl
    Friend WithEvents CmbEmailDeliveryProfile As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ToggleEnableEmail As DevExpress.XtraEditors.ToggleSwitch
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtBody As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    Friend WithEvents PasteItem1 As DevExpress.XtraRichEdit.UI.PasteItem
    Friend WithEvents CutItem1 As DevExpress.XtraRichEdit.UI.CutItem
    Friend WithEvents CopyItem1 As DevExpress.XtraRichEdit.UI.CopyItem
    Friend WithEvents PasteSpecialItem1 As DevExpress.XtraRichEdit.UI.PasteSpecialItem
    Friend WithEvents BarButtonGroup1 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ChangeFontNameItem1 As DevExpress.XtraRichEdit.UI.ChangeFontNameItem
    Friend WithEvents RepositoryItemFontEditRichEdit1 As DevExpress.XtraRichEdit.UI.RepositoryItemFontEditRichEdit
    Friend WithEvents ChangeFontSizeItem1 As DevExpress.XtraRichEdit.UI.ChangeFontSizeItem
    Friend WithEvents RepositoryItemRichEditFontSizeEdit1 As DevExpress.XtraRichEdit.Design.RepositoryItemRichEditFontSizeEdit
    Friend WithEvents FontSizeIncreaseItem1 As DevExpress.XtraRichEdit.UI.FontSizeIncreaseItem
    Friend WithEvents FontSizeDecreaseItem1 As DevExpress.XtraRichEdit.UI.FontSizeDecreaseItem
    Friend WithEvents BarButtonGroup2 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ToggleFontBoldItem1 As DevExpress.XtraRichEdit.UI.ToggleFontBoldItem
    Friend WithEvents ToggleFontItalicItem1 As DevExpress.XtraRichEdit.UI.ToggleFontItalicItem
    Friend WithEvents ToggleFontUnderlineItem1 As DevExpress.XtraRichEdit.UI.ToggleFontUnderlineItem
    Friend WithEvents ToggleFontDoubleUnderlineItem1 As DevExpress.XtraRichEdit.UI.ToggleFontDoubleUnderlineItem
    Friend WithEvents ToggleFontStrikeoutItem1 As DevExpress.XtraRichEdit.UI.ToggleFontStrikeoutItem
    Friend WithEvents ToggleFontDoubleStrikeoutItem1 As DevExpress.XtraRichEdit.UI.ToggleFontDoubleStrikeoutItem
    Friend WithEvents ToggleFontSuperscriptItem1 As DevExpress.XtraRichEdit.UI.ToggleFontSuperscriptItem
    Friend WithEvents ToggleFontSubscriptItem1 As DevExpress.XtraRichEdit.UI.ToggleFontSubscriptItem
    Friend WithEvents BarButtonGroup3 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ChangeFontColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontColorItem
    Friend WithEvents ChangeFontHighlightColorItem1 As DevExpress.XtraRichEdit.UI.ChangeFontHighlightColorItem
    Friend WithEvents ChangeTextCaseItem1 As DevExpress.XtraRichEdit.UI.ChangeTextCaseItem
    Friend WithEvents MakeTextUpperCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextUpperCaseItem
    Friend WithEvents MakeTextLowerCaseItem1 As DevExpress.XtraRichEdit.UI.MakeTextLowerCaseItem
    Friend WithEvents CapitalizeEachWordCaseItem1 As DevExpress.XtraRichEdit.UI.CapitalizeEachWordCaseItem
    Friend WithEvents ToggleTextCaseItem1 As DevExpress.XtraRichEdit.UI.ToggleTextCaseItem
    Friend WithEvents ClearFormattingItem1 As DevExpress.XtraRichEdit.UI.ClearFormattingItem
    Friend WithEvents BarButtonGroup4 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.ToggleBulletedListItem
    Friend WithEvents ToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.ToggleNumberingListItem
    Friend WithEvents ToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.ToggleMultiLevelListItem
    Friend WithEvents RtlToggleBulletedListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleBulletedListItem
    Friend WithEvents RtlToggleNumberingListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleNumberingListItem
    Friend WithEvents RtlToggleMultiLevelListItem1 As DevExpress.XtraRichEdit.UI.RtlToggleMultiLevelListItem
    Friend WithEvents BarButtonGroup5 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents DecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.DecreaseIndentItem
    Friend WithEvents IncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.IncreaseIndentItem
    Friend WithEvents RtlDecreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlDecreaseIndentItem
    Friend WithEvents RtlIncreaseIndentItem1 As DevExpress.XtraRichEdit.UI.RtlIncreaseIndentItem
    Friend WithEvents ToggleParagraphLeftToRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphLeftToRightItem
    Friend WithEvents ToggleParagraphRightToLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphRightToLeftItem
    Friend WithEvents ToggleShowWhitespaceItem1 As DevExpress.XtraRichEdit.UI.ToggleShowWhitespaceItem
    Friend WithEvents BarButtonGroup6 As DevExpress.XtraBars.BarButtonGroup
    Friend WithEvents ToggleParagraphAlignmentLeftItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentLeftItem
    Friend WithEvents ToggleParagraphAlignmentCenterItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentCenterItem
    Friend WithEvents ToggleParagraphAlignmentRightItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentRightItem
    Friend WithEvents ToggleParagraphAlignmentJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyGroupItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyGroupItem
    Friend WithEvents ToggleParagraphAlignmentArabicJustifyItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentArabicJustifyItem
    Friend WithEvents ToggleParagraphAlignmentJustifyLowItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyLowItem
    Friend WithEvents ToggleParagraphAlignmentJustifyMediumItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyMediumItem
    Friend WithEvents ToggleParagraphAlignmentJustifyHighItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentJustifyHighItem
    Friend WithEvents ToggleParagraphAlignmentDistributeItem1 As DevExpress.XtraRichEdit.UI.ToggleParagraphAlignmentDistributeItem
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
    Friend WithEvents HomeRibbonPage1 As DevExpress.XtraRichEdit.UI.HomeRibbonPage
    Friend WithEvents ClipboardRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ClipboardRibbonPageGroup
    Friend WithEvents FontRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.FontRibbonPageGroup
    Friend WithEvents ParagraphRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.ParagraphRibbonPageGroup
    Friend WithEvents EditingRibbonPageGroup1 As DevExpress.XtraRichEdit.UI.EditingRibbonPageGroup
    Friend WithEvents RichEditBarController1 As DevExpress.XtraRichEdit.UI.RichEditBarController
    Friend WithEvents GroupControl2 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents GroupControl1 As DevExpress.XtraEditors.GroupControl
    Friend WithEvents TokenEditTo As DevExpress.XtraEditors.TokenEdit
    Friend WithEvents TokenEditCC As DevExpress.XtraEditors.TokenEdit
    Friend WithEvents BtnSave As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    Friend WithEvents ToggleEnableAnalysis As DevExpress.XtraEditors.ToggleSwitch
End Class
