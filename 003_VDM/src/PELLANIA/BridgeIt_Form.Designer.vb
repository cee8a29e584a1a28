Namespace PELLANIA
Partial Class BridgeIt_Form
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(BridgeIt_Form))
        Dim AccordionContextButton1 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Dim AccordionContextButton2 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Dim AccordionContextButton3 As DevExpress.XtraBars.Navigation.AccordionContextButton = New DevExpress.XtraBars.Navigation.AccordionContextButton()
        Dim EditorButtonImageOptions1 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject1 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject2 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject3 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject4 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SimpleContextButton3 As DevExpress.Utils.SimpleContextButton = New DevExpress.Utils.SimpleContextButton()
        Dim SimpleContextButton4 As DevExpress.Utils.SimpleContextButton = New DevExpress.Utils.SimpleContextButton()
        Me.RibbonControl = New DevExpress.XtraBars.Ribbon.RibbonControl()
        Me.BarButtonItem1 = New DevExpress.XtraBars.BarButtonItem()
        Me.BarStaticItemTokens = New DevExpress.XtraBars.BarStaticItem()
        Me.RibbonStatusBar = New DevExpress.XtraBars.Ribbon.RibbonStatusBar()
        Me.SvgImageCollection1 = New DevExpress.Utils.SvgImageCollection(Me.components)
        Me.PanelControl2 = New DevExpress.XtraEditors.PanelControl()
        Me.AccordionChatHistory = New DevExpress.XtraBars.Navigation.AccordionControl()
        Me.AccordionControlElement1 = New DevExpress.XtraBars.Navigation.AccordionControlElement()
        Me.BtnNewChat = New DevExpress.XtraEditors.SimpleButton()
        Me.CmbDisposition = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.SplitContainerControl1 = New DevExpress.XtraEditors.SplitContainerControl()
        Me.PanelChat = New System.Windows.Forms.FlowLayoutPanel()
        Me.PanelTextAndSend = New DevExpress.XtraEditors.PanelControl()
        Me.BtnSendInput = New DevExpress.XtraEditors.SimpleButton()
        Me.TxtUserInput = New DevExpress.XtraEditors.MemoEdit()
        Me.BtnListen = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnStopListening = New DevExpress.XtraEditors.SimpleButton()
        Me.BtnRegenerateResponse = New DevExpress.XtraEditors.SimpleButton()
        Me.LoadingPanel = New DevExpress.XtraEditors.PanelControl()
        CType(Me.RibbonControl, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SvgImageCollection1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl2, ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl2.SuspendLayout()
        CType(Me.AccordionChatHistory, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CmbDisposition.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SplitContainerControl1.Panel1, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel1.SuspendLayout()
        CType(Me.SplitContainerControl1.Panel2, ComponentModel.ISupportInitialize).BeginInit()
        Me.SplitContainerControl1.Panel2.SuspendLayout()
        Me.SplitContainerControl1.SuspendLayout()
        CType(Me.PanelTextAndSend, ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelTextAndSend.SuspendLayout()
        CType(Me.TxtUserInput.Properties, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LoadingPanel, ComponentModel.ISupportInitialize).BeginInit()
        Me.LoadingPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'RibbonControl
        '
        Me.RibbonControl.ExpandCollapseItem.Id = 0
        Me.RibbonControl.ItemPanelStyle = DevExpress.XtraBars.Ribbon.RibbonItemPanelStyle.Regular
        Me.RibbonControl.Items.AddRange(New DevExpress.XtraBars.BarItem() {Me.RibbonControl.ExpandCollapseItem, Me.BarButtonItem1, Me.BarStaticItemTokens})
        Me.RibbonControl.Location = New System.Drawing.Point(0, 0)
        Me.RibbonControl.MaxItemId = 3
        Me.RibbonControl.Name = "RibbonControl"
        Me.RibbonControl.Size = New System.Drawing.Size(1665, 62)
        Me.RibbonControl.StatusBar = Me.RibbonStatusBar
        '
        'BarButtonItem1
        '
        Me.BarButtonItem1.Caption = "BarButtonItem1"
        Me.BarButtonItem1.Id = 1
        Me.BarButtonItem1.Name = "BarButtonItem1"
        '
        'BarStaticItemTokens
        '
        Me.BarStaticItemTokens.Caption = "00.00"
        Me.BarStaticItemTokens.Id = 2
        Me.BarStaticItemTokens.Name = "BarStaticItemTokens"
        Me.RibbonStatusBar.ItemLinks.Add(Me.BarStaticItemTokens)
        Me.RibbonStatusBar.Location = New System.Drawing.Point(0, 908)
        Me.RibbonStatusBar.Name = "RibbonStatusBar"
        Me.RibbonStatusBar.Ribbon = Me.RibbonControl
        Me.RibbonStatusBar.Size = New System.Drawing.Size(1665, 22)
        '
        'SvgImageCollection1
        '
        Me.SvgImageCollection1.Add("BridgeItMini_Avatar", CType(resources.GetObject("SvgImageCollection1.Add"), DevExpress.Utils.Svg.SvgImage))
        Me.SvgImageCollection1.Add("Accept&Save", CType(resources.GetObject("SvgImageCollection1.Add1"), DevExpress.Utils.Svg.SvgImage))
        '
        'PanelControl2
        '
        Me.PanelControl2.Controls.Add(Me.AccordionChatHistory)
        Me.PanelControl2.Controls.Add(Me.BtnNewChat)
        Me.PanelControl2.Controls.Add(Me.CmbDisposition)
        Me.PanelControl2.Dock = System.Windows.Forms.DockStyle.Left
        Me.PanelControl2.Location = New System.Drawing.Point(2, 2)
        Me.PanelControl2.Name = "PanelControl2"
        Me.PanelControl2.Size = New System.Drawing.Size(316, 842)
        Me.PanelControl2.TabIndex = 19
        '
        'AccordionChatHistory
        '
        Me.AccordionChatHistory.AllowHtmlText = False
        Me.AccordionChatHistory.AllowItemSelection = True
        Me.AccordionChatHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AccordionChatHistory.Elements.AddRange(New DevExpress.XtraBars.Navigation.AccordionControlElement() {Me.AccordionControlElement1})
        Me.AccordionChatHistory.ExpandElementMode = DevExpress.XtraBars.Navigation.ExpandElementMode.Multiple
        AccordionContextButton1.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton1.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Center
        AccordionContextButton1.AnchorAlignment = DevExpress.Utils.AnchorAlignment.Right
        AccordionContextButton1.Id = New Guid("0f956e96-7f23-4e6b-8d34-a16f0f4110ae")
        AccordionContextButton1.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton1.ImageOptionsCollection.ItemNormal.SvgImageSize = New Size(20, 20)
        AccordionContextButton1.Name = "BtnEdit_GroupContextMenuDefaultButton"
        AccordionContextButton1.Padding = New Padding(0, 0, 10, 0)
        AccordionContextButton2.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton2.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Center
        AccordionContextButton2.Id = New Guid("22736962-c70f-49b3-84a6-73900ea86836")
        AccordionContextButton2.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage1"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton2.ImageOptionsCollection.ItemNormal.SvgImageSize = New Size(20, 20)
        AccordionContextButton2.Name = "BtnChange_GroupContextMenuDefaultButton"
        AccordionContextButton3.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        AccordionContextButton3.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Center
        AccordionContextButton3.Id = New Guid("837ed2de-13f5-4823-9b42-a2a01aa7e795")
        AccordionContextButton3.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage2"), DevExpress.Utils.Svg.SvgImage)
        AccordionContextButton3.ImageOptionsCollection.ItemNormal.SvgImageSize = New Size(20, 20)
        AccordionContextButton3.Name = "BtnDelete_GroupContextMenuDefaultButton"
        AccordionContextButton3.Padding = New Padding(10, 0, 0, 0)
        AccordionContextButton3.Visibility = DevExpress.Utils.ContextItemVisibility.Visible
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton1)
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton2)
        Me.AccordionChatHistory.GroupContextButtons.Add(AccordionContextButton3)
        Me.AccordionChatHistory.Location = New System.Drawing.Point(2, 80)
        Me.AccordionChatHistory.Name = "AccordionChatHistory"
        Me.AccordionChatHistory.OptionsFooter.ActiveGroupDisplayMode = DevExpress.XtraBars.Navigation.ActiveGroupDisplayMode.Default
        Me.AccordionChatHistory.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AccordionChatHistory.ShowFilterControl = DevExpress.XtraBars.Navigation.ShowFilterControl.Never
        Me.AccordionChatHistory.Size = New System.Drawing.Size(312, 760)
        Me.AccordionChatHistory.TabIndex = 12
        '
        'AccordionControlElement1
        '
        Me.AccordionControlElement1.Expanded = True
        Me.AccordionControlElement1.HeaderVisible = False
        Me.AccordionControlElement1.Name = "AccordionControlElement1"
        Me.AccordionControlElement1.Text = "Chats"
        '
        'BtnNewChat
        '
        Me.BtnNewChat.Appearance.Options.UseTextOptions = True
        Me.BtnNewChat.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        Me.BtnNewChat.Dock = System.Windows.Forms.DockStyle.Top
        Me.BtnNewChat.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.BtnNewChat.ImageOptions.SvgImage = CType(resources.GetObject("BtnNewChat.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnNewChat.ImageOptions.SvgImageSize = New Size(25, 25)
        Me.BtnNewChat.Location = New System.Drawing.Point(2, 32)
        Me.BtnNewChat.Name = "BtnNewChat"
        Me.BtnNewChat.Size = New System.Drawing.Size(312, 48)
        Me.BtnNewChat.TabIndex = 20
        Me.BtnNewChat.Text = "New Chat "
        '
        'CmbDisposition
        '
        Me.CmbDisposition.Dock = System.Windows.Forms.DockStyle.Top
        Me.CmbDisposition.Location = New System.Drawing.Point(2, 2)
        Me.CmbDisposition.MenuManager = Me.RibbonControl
        Me.CmbDisposition.Name = "CmbDisposition"
        Me.CmbDisposition.Properties.Appearance.Options.UseTextOptions = True
        Me.CmbDisposition.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.CmbDisposition.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.CmbDisposition.Properties.AppearanceDropDown.Options.UseTextOptions = True
        Me.CmbDisposition.Properties.AppearanceDropDown.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.CmbDisposition.Properties.AutoHeight = False
        Me.CmbDisposition.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Up, "", -1, True, True, True, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        SimpleContextButton3.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        SimpleContextButton3.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Center
        SimpleContextButton3.Id = New Guid("4065388a-36e2-4a20-a85e-b5d319bd924b")
        SimpleContextButton3.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage4"), DevExpress.Utils.Svg.SvgImage)
        SimpleContextButton3.ImageOptionsCollection.ItemNormal.SvgImageSize = New Size(20, 20)
        SimpleContextButton3.Name = "BtnEdit_CmbTokens_ContextMenuDefaultButton"
        SimpleContextButton4.AlignmentOptions.Panel = DevExpress.Utils.ContextItemPanel.Center
        SimpleContextButton4.AlignmentOptions.Position = DevExpress.Utils.ContextItemPosition.Center
        SimpleContextButton4.Id = New Guid("a1df4924-4ee8-42f2-9099-e7fdf7c2937c")
        SimpleContextButton4.ImageOptionsCollection.ItemNormal.SvgImage = CType(resources.GetObject("resource.SvgImage5"), DevExpress.Utils.Svg.SvgImage)
        SimpleContextButton4.ImageOptionsCollection.ItemNormal.SvgImageSize = New Size(20, 20)
        SimpleContextButton4.Name = "BtnChange_CmbTokens_ContextMenuDefaultButton"
        Me.CmbDisposition.Properties.ContextButtons.Add(SimpleContextButton3)
        Me.CmbDisposition.Properties.ContextButtons.Add(SimpleContextButton4)
        Me.CmbDisposition.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.CmbDisposition.Size = New System.Drawing.Size(312, 30)
        Me.CmbDisposition.TabIndex = 25
        '
        'SplitContainerControl1
        '
        Me.SplitContainerControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerControl1.Horizontal = False
        Me.SplitContainerControl1.Location = New System.Drawing.Point(318, 2)
        Me.SplitContainerControl1.Name = "SplitContainerControl1"
        '
        'SplitContainerControl1.Panel1
        '
        Me.SplitContainerControl1.Panel1.Controls.Add(Me.PanelChat)
        Me.SplitContainerControl1.Panel1.Text = "Panel1"
        '
        'SplitContainerControl1.Panel2
        '
        Me.SplitContainerControl1.Panel2.Controls.Add(Me.PanelTextAndSend)
        Me.SplitContainerControl1.Panel2.Text = "Panel2"
        Me.SplitContainerControl1.Size = New System.Drawing.Size(1345, 842)
        Me.SplitContainerControl1.SplitterPosition = 665
        Me.SplitContainerControl1.TabIndex = 20
        '
        'PanelChat
        '
        Me.PanelChat.AutoScroll = True
        Me.PanelChat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelChat.Location = New System.Drawing.Point(0, 0)
        Me.PanelChat.Name = "PanelChat"
        Me.PanelChat.Size = New System.Drawing.Size(1345, 665)
        Me.PanelChat.TabIndex = 16
        '
        'PanelTextAndSend
        '
        Me.PanelTextAndSend.Controls.Add(Me.BtnSendInput)
        Me.PanelTextAndSend.Controls.Add(Me.TxtUserInput)
        Me.PanelTextAndSend.Controls.Add(Me.BtnListen)
        Me.PanelTextAndSend.Controls.Add(Me.BtnStopListening)
        Me.PanelTextAndSend.Controls.Add(Me.BtnRegenerateResponse)
        Me.PanelTextAndSend.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelTextAndSend.Location = New System.Drawing.Point(0, 0)
        Me.PanelTextAndSend.Name = "PanelTextAndSend"
        Me.PanelTextAndSend.Size = New System.Drawing.Size(1345, 167)
        Me.PanelTextAndSend.TabIndex = 16
        '
        'BtnSendInput
        '
        Me.BtnSendInput.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.BtnSendInput.Enabled = False
        Me.BtnSendInput.ImageOptions.SvgImage = CType(resources.GetObject("BtnSendInput.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnSendInput.Location = New System.Drawing.Point(1241, 88)
        Me.BtnSendInput.Name = "BtnSendInput"
        Me.BtnSendInput.Size = New System.Drawing.Size(44, 46)
        Me.BtnSendInput.TabIndex = 0
        '
        'TxtUserInput
        '
        Me.TxtUserInput.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TxtUserInput.Enabled = False
        Me.TxtUserInput.Location = New System.Drawing.Point(73, 10)
        Me.TxtUserInput.MenuManager = Me.RibbonControl
        Me.TxtUserInput.Name = "TxtUserInput"
        Me.TxtUserInput.Properties.Appearance.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.TxtUserInput.Properties.Appearance.Options.UseFont = True
        Me.TxtUserInput.Size = New System.Drawing.Size(1162, 144)
        Me.TxtUserInput.TabIndex = 1
        '
        'BtnListen
        '
        Me.BtnListen.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.BtnListen.Enabled = False
        Me.BtnListen.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.BtnListen.ImageOptions.SvgImage = CType(resources.GetObject("BtnListen.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnListen.Location = New System.Drawing.Point(1241, 36)
        Me.BtnListen.Name = "BtnListen"
        Me.BtnListen.Size = New System.Drawing.Size(44, 46)
        Me.BtnListen.TabIndex = 3
        '
        'BtnStopListening
        '
        Me.BtnStopListening.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.BtnStopListening.Enabled = False
        Me.BtnStopListening.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.BtnStopListening.ImageOptions.SvgImage = CType(resources.GetObject("BtnStopListening.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnStopListening.Location = New System.Drawing.Point(1241, 36)
        Me.BtnStopListening.Name = "BtnStopListening"
        Me.BtnStopListening.Size = New System.Drawing.Size(44, 46)
        Me.BtnStopListening.TabIndex = 4
        Me.BtnStopListening.Visible = False
        '
        'BtnRegenerateResponse
        '
        Me.BtnRegenerateResponse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnRegenerateResponse.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        Me.BtnRegenerateResponse.ImageOptions.ImageToTextIndent = 7
        Me.BtnRegenerateResponse.ImageOptions.SvgImage = CType(resources.GetObject("BtnRegenerateResponse.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnRegenerateResponse.Location = New System.Drawing.Point(558, 10)
        Me.BtnRegenerateResponse.MinimumSize = New System.Drawing.Size(178, 32)
        Me.BtnRegenerateResponse.Name = "BtnRegenerateResponse"
        Me.BtnRegenerateResponse.Size = New System.Drawing.Size(205, 32)
        Me.BtnRegenerateResponse.TabIndex = 2
        Me.BtnRegenerateResponse.Text = "Regenerate Response"
        '
        'LoadingPanel
        '
        Me.LoadingPanel.Controls.Add(Me.SplitContainerControl1)
        Me.LoadingPanel.Controls.Add(Me.PanelControl2)
        Me.LoadingPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LoadingPanel.Location = New System.Drawing.Point(0, 62)
        Me.LoadingPanel.Name = "LoadingPanel"
        Me.LoadingPanel.Size = New System.Drawing.Size(1665, 846)
        Me.LoadingPanel.TabIndex = 16
        '
        'BridgeIt_Form
        '
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New Size(1665, 930)
        Me.Controls.Add(Me.LoadingPanel)
        Me.Controls.Add(Me.RibbonStatusBar)
        Me.Controls.Add(Me.RibbonControl)
        Me.Name = "BridgeIt_Form"
        Me.Ribbon = Me.RibbonControl
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.StatusBar = Me.RibbonStatusBar
        Me.Text = "BridgeIt"
        CType(Me.RibbonControl, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SvgImageCollection1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl2, ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl2.ResumeLayout(False)
        CType(Me.AccordionChatHistory, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CmbDisposition.Properties, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SplitContainerControl1.Panel1, ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel1.ResumeLayout(False)
        CType(Me.SplitContainerControl1.Panel2, ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.Panel2.ResumeLayout(False)
        CType(Me.SplitContainerControl1, ComponentModel.ISupportInitialize).EndInit()
        Me.SplitContainerControl1.ResumeLayout(False)
        CType(Me.PanelTextAndSend, ComponentModel.ISupportInitialize).EndInit()
        Me.PanelTextAndSend.ResumeLayout(False)
        CType(Me.TxtUserInput.Properties, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LoadingPanel, ComponentModel.ISupportInitialize).EndInit()
        Me.LoadingPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
