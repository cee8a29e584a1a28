Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost, IFinishedReportDesignerAsyncContextHost

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart4()
        Dim SuperToolTip19 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem19 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem19 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip20 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem20 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem20 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip21 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem21 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem21 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip22 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem22 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem22 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip23 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem23 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem23 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip24 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem24 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem24 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip25 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem25 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem25 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip26 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem26 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem26 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip27 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem27 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem27 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip28 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem28 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem28 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip29 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem29 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem29 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip30 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem30 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem30 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip31 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem31 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem31 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip32 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem32 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem32 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip33 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem33 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem33 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip34 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem34 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem34 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip35 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem35 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem35 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip36 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem36 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem36 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip37 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem37 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem37 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip38 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem38 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem38 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip39 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem39 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem39 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip40 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem40 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem40 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip41 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem41 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem41 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip42 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem42 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem42 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip43 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem43 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem43 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip44 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem44 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem44 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip45 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem45 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem45 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip46 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem46 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem46 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip47 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem47 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem47 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip48 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem48 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem48 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip49 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem49 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem49 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip50 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem50 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem50 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip51 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem51 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem51 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip52 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem52 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem52 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip53 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem53 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem53 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip54 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem54 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem54 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip55 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem55 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem55 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip56 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem56 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem56 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip57 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem57 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem57 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip58 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem58 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem58 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip59 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem59 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem59 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip60 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem60 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem60 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip61 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem61 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem61 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        '
        'CommandBarEditItem3
        '
        Me.CommandBarEditItem3.Id = 92
        Me.CommandBarEditItem3.Name = "CommandBarEditItem3"
        '
        'SuperToolTip19
        '
        SuperToolTip19.FixedTooltipWidth = True
        ToolTipTitleItem19.Text = "Cell Horizontal Spacing"
        ToolTipItem19.LeftIndent = 6
        ToolTipItem19.Text = "Set the horizontal spacing between adjacent cells."
        SuperToolTip19.Items.Add(ToolTipTitleItem19)
        SuperToolTip19.Items.Add(ToolTipItem19)
        SuperToolTip19.MaxWidth = 210
        Me.CommandBarEditItem3.SuperTip = SuperToolTip19
        '
        'RepositoryItemSpinEdit3
        '
        Me.RepositoryItemSpinEdit3.AutoHeight = False
        Me.RepositoryItemSpinEdit3.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemSpinEdit3.MaxValue = New Decimal(New Integer() {-1, -1, -1, 0})
        Me.RepositoryItemSpinEdit3.Name = "RepositoryItemSpinEdit3"
        '
        'CommandBarEditItem4
        '
        Me.CommandBarEditItem4.Caption = "Vertical Spacing: "
        Me.CommandBarEditItem4.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SetParentCellVerticalSpacing
        Me.CommandBarEditItem4.Edit = Me.RepositoryItemSpinEdit4
        Me.CommandBarEditItem4.EditWidth = 50
        Me.CommandBarEditItem4.Enabled = False
        Me.CommandBarEditItem4.Id = 93
        Me.CommandBarEditItem4.Name = "CommandBarEditItem4"
        '
        'SuperToolTip20
        '
        SuperToolTip20.FixedTooltipWidth = True
        ToolTipTitleItem20.Text = "Cell Vertical Spacing"
        ToolTipItem20.LeftIndent = 6
        ToolTipItem20.Text = "Set the vertical spacing between adjacent cells."
        SuperToolTip20.Items.Add(ToolTipTitleItem20)
        SuperToolTip20.Items.Add(ToolTipItem20)
        SuperToolTip20.MaxWidth = 210
        Me.CommandBarEditItem4.SuperTip = SuperToolTip20
        '
        'RepositoryItemSpinEdit4
        '
        Me.RepositoryItemSpinEdit4.AutoHeight = False
        Me.RepositoryItemSpinEdit4.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemSpinEdit4.MaxValue = New Decimal(New Integer() {-1, -1, -1, 0})
        Me.RepositoryItemSpinEdit4.Name = "RepositoryItemSpinEdit4"
        '
        'CommandBarEditItem5
        '
        Me.CommandBarEditItem5.Caption = "Border Dash Style"
        Me.CommandBarEditItem5.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.BorderDashStyle
        Me.CommandBarEditItem5.Edit = Me.RepositoryItemImageComboBox1
        Me.CommandBarEditItem5.EditWidth = 86
        Me.CommandBarEditItem5.Enabled = False
        Me.CommandBarEditItem5.Id = 94
        Me.CommandBarEditItem5.Name = "CommandBarEditItem5"
        '
        'SuperToolTip21
        '
        SuperToolTip21.FixedTooltipWidth = True
        ToolTipTitleItem21.Text = "Border Dash Style"
        ToolTipItem21.LeftIndent = 6
        ToolTipItem21.Text = "Change the border dash style."
        SuperToolTip21.Items.Add(ToolTipTitleItem21)
        SuperToolTip21.Items.Add(ToolTipItem21)
        SuperToolTip21.MaxWidth = 210
        Me.CommandBarEditItem5.SuperTip = SuperToolTip21
        '
        'RepositoryItemImageComboBox1
        '
        Me.RepositoryItemImageComboBox1.AutoHeight = False
        Me.RepositoryItemImageComboBox1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemImageComboBox1.Name = "RepositoryItemImageComboBox1"
        '
        'CommandBarEditItem6
        '
        Me.CommandBarEditItem6.Caption = "Control: "
        Me.CommandBarEditItem6.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SelectControlActionEventControl
        Me.CommandBarEditItem6.Edit = Me.RepositoryItemLookUpEdit1
        Me.CommandBarEditItem6.EditWidth = 300
        Me.CommandBarEditItem6.Enabled = False
        Me.CommandBarEditItem6.Id = 95
        Me.CommandBarEditItem6.Name = "CommandBarEditItem6"
        '
        'SuperToolTip22
        '
        SuperToolTip22.FixedTooltipWidth = True
        ToolTipTitleItem22.Text = "Control"
        ToolTipItem22.LeftIndent = 6
        ToolTipItem22.Text = "Select a required control for specifying an event."
        SuperToolTip22.Items.Add(ToolTipTitleItem22)
        SuperToolTip22.Items.Add(ToolTipItem22)
        SuperToolTip22.MaxWidth = 210
        Me.CommandBarEditItem6.SuperTip = SuperToolTip22
        '
        'RepositoryItemLookUpEdit1
        '
        Me.RepositoryItemLookUpEdit1.AutoHeight = False
        Me.RepositoryItemLookUpEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemLookUpEdit1.Name = "RepositoryItemLookUpEdit1"
        '
        'CommandBarEditItem7
        '
        Me.CommandBarEditItem7.Caption = "Event: "
        Me.CommandBarEditItem7.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SelectControlActionEvent
        Me.CommandBarEditItem7.Edit = Me.RepositoryItemComboBox1
        Me.CommandBarEditItem7.EditWidth = 300
        Me.CommandBarEditItem7.Enabled = False
        Me.CommandBarEditItem7.Id = 96
        Me.CommandBarEditItem7.Name = "CommandBarEditItem7"
        '
        'SuperToolTip23
        '
        SuperToolTip23.FixedTooltipWidth = True
        ToolTipTitleItem23.Text = "Event"
        ToolTipItem23.LeftIndent = 6
        ToolTipItem23.Text = "Select one of the available events."
        SuperToolTip23.Items.Add(ToolTipTitleItem23)
        SuperToolTip23.Items.Add(ToolTipItem23)
        SuperToolTip23.MaxWidth = 210
        Me.CommandBarEditItem7.SuperTip = SuperToolTip23
        '
        'RepositoryItemComboBox1
        '
        Me.RepositoryItemComboBox1.AutoHeight = False
        Me.RepositoryItemComboBox1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemComboBox1.Name = "RepositoryItemComboBox1"
        '
        'CommandBarItem75
        '
        Me.CommandBarItem75.Caption = "Table"
        Me.CommandBarItem75.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SelectTable
        Me.CommandBarItem75.Enabled = False
        Me.CommandBarItem75.Id = 97
        Me.CommandBarItem75.Name = "CommandBarItem75"
        '
        'SuperToolTip24
        '
        SuperToolTip24.FixedTooltipWidth = True
        ToolTipTitleItem24.Text = "Select Table"
        ToolTipItem24.LeftIndent = 6
        ToolTipItem24.Text = "Select the entire table."
        SuperToolTip24.Items.Add(ToolTipTitleItem24)
        SuperToolTip24.Items.Add(ToolTipItem24)
        SuperToolTip24.MaxWidth = 210
        Me.CommandBarItem75.SuperTip = SuperToolTip24
        '
        'CommandBarItem76
        '
        Me.CommandBarItem76.Caption = "Row"
        Me.CommandBarItem76.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SelectRow
        Me.CommandBarItem76.Enabled = False
        Me.CommandBarItem76.Id = 98
        Me.CommandBarItem76.Name = "CommandBarItem76"
        '
        'SuperToolTip25
        '
        SuperToolTip25.FixedTooltipWidth = True
        ToolTipTitleItem25.Text = "Select Row"
        ToolTipItem25.LeftIndent = 6
        ToolTipItem25.Text = "Select the current row."
        SuperToolTip25.Items.Add(ToolTipTitleItem25)
        SuperToolTip25.Items.Add(ToolTipItem25)
        SuperToolTip25.MaxWidth = 210
        Me.CommandBarItem76.SuperTip = SuperToolTip25
        '
        'CommandBarItem77
        '
        Me.CommandBarItem77.Caption = "Column"
        Me.CommandBarItem77.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SelectColumn
        Me.CommandBarItem77.Enabled = False
        Me.CommandBarItem77.Id = 99
        Me.CommandBarItem77.Name = "CommandBarItem77"
        '
        'SuperToolTip26
        '
        SuperToolTip26.FixedTooltipWidth = True
        ToolTipTitleItem26.Text = "Select Column"
        ToolTipItem26.LeftIndent = 6
        ToolTipItem26.Text = "Select the current column."
        SuperToolTip26.Items.Add(ToolTipTitleItem26)
        SuperToolTip26.Items.Add(ToolTipItem26)
        SuperToolTip26.MaxWidth = 210
        Me.CommandBarItem77.SuperTip = SuperToolTip26
        '
        'CommandBarItem78
        '
        Me.CommandBarItem78.Caption = "Cell"
        Me.CommandBarItem78.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DeleteCell
        Me.CommandBarItem78.Enabled = False
        Me.CommandBarItem78.Id = 100
        Me.CommandBarItem78.Name = "CommandBarItem78"
        '
        'SuperToolTip27
        '
        SuperToolTip27.FixedTooltipWidth = True
        ToolTipTitleItem27.Text = "Delete Cell"
        ToolTipItem27.LeftIndent = 6
        ToolTipItem27.Text = "Delete the current cell."
        SuperToolTip27.Items.Add(ToolTipTitleItem27)
        SuperToolTip27.Items.Add(ToolTipItem27)
        SuperToolTip27.MaxWidth = 210
        Me.CommandBarItem78.SuperTip = SuperToolTip27
        '
        'CommandBarItem79
        '
        Me.CommandBarItem79.Caption = "Row"
        Me.CommandBarItem79.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DeleteRow
        Me.CommandBarItem79.Enabled = False
        Me.CommandBarItem79.Id = 101
        Me.CommandBarItem79.Name = "CommandBarItem79"
        '
        'SuperToolTip28
        '
        SuperToolTip28.FixedTooltipWidth = True
        ToolTipTitleItem28.Text = "Delete Row"
        ToolTipItem28.LeftIndent = 6
        ToolTipItem28.Text = "Delete the current row."
        SuperToolTip28.Items.Add(ToolTipTitleItem28)
        SuperToolTip28.Items.Add(ToolTipItem28)
        SuperToolTip28.MaxWidth = 210
        Me.CommandBarItem79.SuperTip = SuperToolTip28
        '
        'CommandBarItem80
        '
        Me.CommandBarItem80.Caption = "Column"
        Me.CommandBarItem80.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DeleteColumn
        Me.CommandBarItem80.Enabled = False
        Me.CommandBarItem80.Id = 102
        Me.CommandBarItem80.Name = "CommandBarItem80"
        '
        'SuperToolTip29
        '
        SuperToolTip29.FixedTooltipWidth = True
        ToolTipTitleItem29.Text = "Delete Column"
        ToolTipItem29.LeftIndent = 6
        ToolTipItem29.Text = "Delete the current column."
        SuperToolTip29.Items.Add(ToolTipTitleItem29)
        SuperToolTip29.Items.Add(ToolTipItem29)
        SuperToolTip29.MaxWidth = 210
        Me.CommandBarItem80.SuperTip = SuperToolTip29
        '
        'CommandBarItem81
        '
        Me.CommandBarItem81.Caption = "Table"
        Me.CommandBarItem81.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DeleteTable
        Me.CommandBarItem81.Enabled = False
        Me.CommandBarItem81.Id = 103
        Me.CommandBarItem81.Name = "CommandBarItem81"
        '
        'SuperToolTip30
        '
        SuperToolTip30.FixedTooltipWidth = True
        ToolTipTitleItem30.Text = "Delete Table"
        ToolTipItem30.LeftIndent = 6
        ToolTipItem30.Text = "Delete the entire table."
        SuperToolTip30.Items.Add(ToolTipTitleItem30)
        SuperToolTip30.Items.Add(ToolTipItem30)
        SuperToolTip30.MaxWidth = 210
        Me.CommandBarItem81.SuperTip = SuperToolTip30
        '
        'CommandBarItem82
        '
        Me.CommandBarItem82.Caption = "Row Above"
        Me.CommandBarItem82.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.InsertRowAbove
        Me.CommandBarItem82.Enabled = False
        Me.CommandBarItem82.Id = 104
        Me.CommandBarItem82.Name = "CommandBarItem82"
        '
        'SuperToolTip31
        '
        SuperToolTip31.FixedTooltipWidth = True
        ToolTipTitleItem31.Text = "Insert Row Above"
        ToolTipItem31.LeftIndent = 6
        ToolTipItem31.Text = "Add a new row directly above the current row."
        SuperToolTip31.Items.Add(ToolTipTitleItem31)
        SuperToolTip31.Items.Add(ToolTipItem31)
        SuperToolTip31.MaxWidth = 210
        Me.CommandBarItem82.SuperTip = SuperToolTip31
        '
        'CommandBarItem83
        '
        Me.CommandBarItem83.Caption = "Row Below"
        Me.CommandBarItem83.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.InsertRowBelow
        Me.CommandBarItem83.Enabled = False
        Me.CommandBarItem83.Id = 105
        Me.CommandBarItem83.Name = "CommandBarItem83"
        '
        'SuperToolTip32
        '
        SuperToolTip32.FixedTooltipWidth = True
        ToolTipTitleItem32.Text = "Insert Row Below"
        ToolTipItem32.LeftIndent = 6
        ToolTipItem32.Text = "Add a new row directly below the current row."
        SuperToolTip32.Items.Add(ToolTipTitleItem32)
        SuperToolTip32.Items.Add(ToolTipItem32)
        SuperToolTip32.MaxWidth = 210
        Me.CommandBarItem83.SuperTip = SuperToolTip32
        '
        'CommandBarItem84
        '
        Me.CommandBarItem84.Caption = "Column to Left"
        Me.CommandBarItem84.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.InsertColumnToLeft
        Me.CommandBarItem84.Enabled = False
        Me.CommandBarItem84.Id = 106
        Me.CommandBarItem84.Name = "CommandBarItem84"
        '
        'SuperToolTip33
        '
        SuperToolTip33.FixedTooltipWidth = True
        ToolTipTitleItem33.Text = "Insert Column to Left"
        ToolTipItem33.LeftIndent = 6
        ToolTipItem33.Text = "Add a new column directly to the left of the current column."
        SuperToolTip33.Items.Add(ToolTipTitleItem33)
        SuperToolTip33.Items.Add(ToolTipItem33)
        SuperToolTip33.MaxWidth = 210
        Me.CommandBarItem84.SuperTip = SuperToolTip33
        '
        'CommandBarItem85
        '
        Me.CommandBarItem85.Caption = "Column to Right"
        Me.CommandBarItem85.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.InsertColumnToRight
        Me.CommandBarItem85.Enabled = False
        Me.CommandBarItem85.Id = 107
        Me.CommandBarItem85.Name = "CommandBarItem85"
        '
        'SuperToolTip34
        '
        SuperToolTip34.FixedTooltipWidth = True
        ToolTipTitleItem34.Text = "Insert Column to Right"
        ToolTipItem34.LeftIndent = 6
        ToolTipItem34.Text = "Add a new column directly to the right of the current column."
        SuperToolTip34.Items.Add(ToolTipTitleItem34)
        SuperToolTip34.Items.Add(ToolTipItem34)
        SuperToolTip34.MaxWidth = 210
        Me.CommandBarItem85.SuperTip = SuperToolTip34
        '
        'CommandBarItem86
        '
        Me.CommandBarItem86.Caption = "Rows"
        Me.CommandBarItem86.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DistributeRowsVertically
        Me.CommandBarItem86.Enabled = False
        Me.CommandBarItem86.Id = 108
        Me.CommandBarItem86.Name = "CommandBarItem86"
        '
        'SuperToolTip35
        '
        SuperToolTip35.FixedTooltipWidth = True
        ToolTipTitleItem35.Text = "Distribute Rows Evenly"
        ToolTipItem35.LeftIndent = 6
        ToolTipItem35.Text = "Distribute the height of the selected rows equally between them."
        SuperToolTip35.Items.Add(ToolTipTitleItem35)
        SuperToolTip35.Items.Add(ToolTipItem35)
        SuperToolTip35.MaxWidth = 210
        Me.CommandBarItem86.SuperTip = SuperToolTip35
        '
        'CommandBarItem87
        '
        Me.CommandBarItem87.Caption = "Columns"
        Me.CommandBarItem87.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.DistributeColumnsHorizontally
        Me.CommandBarItem87.Enabled = False
        Me.CommandBarItem87.Id = 109
        Me.CommandBarItem87.Name = "CommandBarItem87"
        '
        'SuperToolTip36
        '
        SuperToolTip36.FixedTooltipWidth = True
        ToolTipTitleItem36.Text = "Distribute Columns Evenly"
        ToolTipItem36.LeftIndent = 6
        ToolTipItem36.Text = "Distribute the width of the selected columns equally between them."
        SuperToolTip36.Items.Add(ToolTipTitleItem36)
        SuperToolTip36.Items.Add(ToolTipItem36)
        SuperToolTip36.MaxWidth = 210
        Me.CommandBarItem87.SuperTip = SuperToolTip36
        '
        'CommandBarItem88
        '
        Me.CommandBarItem88.Caption = "Merge Cells"
        Me.CommandBarItem88.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.MergeCells
        Me.CommandBarItem88.Enabled = False
        Me.CommandBarItem88.Id = 110
        Me.CommandBarItem88.Name = "CommandBarItem88"
        '
        'SuperToolTip37
        '
        SuperToolTip37.FixedTooltipWidth = True
        ToolTipTitleItem37.Text = "Merge Cells"
        ToolTipItem37.LeftIndent = 6
        ToolTipItem37.Text = "Merge the selected cells into one cell."
        SuperToolTip37.Items.Add(ToolTipTitleItem37)
        SuperToolTip37.Items.Add(ToolTipItem37)
        SuperToolTip37.MaxWidth = 210
        Me.CommandBarItem88.SuperTip = SuperToolTip37
        '
        'CommandBarItem89
        '
        Me.CommandBarItem89.Caption = "Split Cells"
        Me.CommandBarItem89.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SplitCells
        Me.CommandBarItem89.Enabled = False
        Me.CommandBarItem89.Id = 111
        Me.CommandBarItem89.Name = "CommandBarItem89"
        '
        'SuperToolTip38
        '
        SuperToolTip38.FixedTooltipWidth = True
        ToolTipTitleItem38.Text = "Split Cells"
        ToolTipItem38.LeftIndent = 6
        ToolTipItem38.Text = "Split the selected cells into the specified number of rows or columns."
        SuperToolTip38.Items.Add(ToolTipTitleItem38)
        SuperToolTip38.Items.Add(ToolTipItem38)
        SuperToolTip38.MaxWidth = 210
        Me.CommandBarItem89.SuperTip = SuperToolTip38
        '
        'CommandBarItem90
        '
        Me.CommandBarItem90.Caption = "Run Designer"
        Me.CommandBarItem90.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RunPivotGridDesigner
        Me.CommandBarItem90.Enabled = False
        Me.CommandBarItem90.Id = 112
        Me.CommandBarItem90.Name = "CommandBarItem90"
        '
        'SuperToolTip39
        '
        SuperToolTip39.FixedTooltipWidth = True
        ToolTipTitleItem39.Text = "Run Designer"
        ToolTipItem39.LeftIndent = 6
        ToolTipItem39.Text = $"Run the Pivot Grid Designer that allows customizing fields, the control's layout, a" & $"ppearance settings and printing options."
        SuperToolTip39.Items.Add(ToolTipTitleItem39)
        SuperToolTip39.Items.Add(ToolTipItem39)
        SuperToolTip39.MaxWidth = 210
        Me.CommandBarItem90.SuperTip = SuperToolTip39
        '
        'CommandBarItem91
        '
        Me.CommandBarItem91.Caption = "Add Data Source"
        Me.CommandBarItem91.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddPivotGridDataSource
        Me.CommandBarItem91.Enabled = False
        Me.CommandBarItem91.Id = 113
        Me.CommandBarItem91.Name = "CommandBarItem91"
        '
        'SuperToolTip40
        '
        SuperToolTip40.FixedTooltipWidth = True
        ToolTipTitleItem40.Text = "Add Data Source"
        ToolTipItem40.LeftIndent = 6
        ToolTipItem40.Text = "Set up a data source for a Pivot Grid."
        SuperToolTip40.Items.Add(ToolTipTitleItem40)
        SuperToolTip40.Items.Add(ToolTipItem40)
        SuperToolTip40.MaxWidth = 210
        Me.CommandBarItem91.SuperTip = SuperToolTip40
        '
        'CommandBarItem92
        '
        Me.CommandBarItem92.Caption = "Remove Field"
        Me.CommandBarItem92.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RemovePivotGridField
        Me.CommandBarItem92.Enabled = False
        Me.CommandBarItem92.Id = 114
        Me.CommandBarItem92.Name = "CommandBarItem92"
        '
        'SuperToolTip41
        '
        SuperToolTip41.FixedTooltipWidth = True
        ToolTipTitleItem41.Text = "Remove Field"
        ToolTipItem41.LeftIndent = 6
        ToolTipItem41.Text = "Remove the selected Pivot Grid field."
        SuperToolTip41.Items.Add(ToolTipTitleItem41)
        SuperToolTip41.Items.Add(ToolTipItem41)
        SuperToolTip41.MaxWidth = 210
        Me.CommandBarItem92.SuperTip = SuperToolTip41
        '
        'CommandBarItem93
        '
        Me.CommandBarItem93.ActAsDropDown = True
        Me.CommandBarItem93.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem93.Caption = "Add Field"
        Me.CommandBarItem93.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddPivotGridField
        Me.CommandBarItem93.Enabled = False
        Me.CommandBarItem93.Id = 115
        Me.CommandBarItem93.Name = "CommandBarItem93"
        '
        'SuperToolTip42
        '
        SuperToolTip42.FixedTooltipWidth = True
        ToolTipTitleItem42.Text = "Add Field"
        ToolTipItem42.LeftIndent = 6
        ToolTipItem42.Text = "Add a new Pivot Grid field to a required header area."
        SuperToolTip42.Items.Add(ToolTipTitleItem42)
        SuperToolTip42.Items.Add(ToolTipItem42)
        SuperToolTip42.MaxWidth = 210
        Me.CommandBarItem93.SuperTip = SuperToolTip42
        '
        'CommandBarItem94
        '
        Me.CommandBarItem94.Caption = "Vertical Lines"
        Me.CommandBarItem94.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPivotGridVerticalLines
        Me.CommandBarItem94.Enabled = False
        Me.CommandBarItem94.Id = 116
        Me.CommandBarItem94.Name = "CommandBarItem94"
        '
        'SuperToolTip43
        '
        SuperToolTip43.FixedTooltipWidth = True
        ToolTipTitleItem43.Text = "Print Vertical Lines"
        ToolTipItem43.LeftIndent = 6
        ToolTipItem43.Text = "Print vertical grid lines."
        SuperToolTip43.Items.Add(ToolTipTitleItem43)
        SuperToolTip43.Items.Add(ToolTipItem43)
        SuperToolTip43.MaxWidth = 210
        Me.CommandBarItem94.SuperTip = SuperToolTip43
        '
        'CommandBarItem95
        '
        Me.CommandBarItem95.Caption = "Horizontal Lines"
        Me.CommandBarItem95.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPivotGridHorizontalLines
        Me.CommandBarItem95.Enabled = False
        Me.CommandBarItem95.Id = 117
        Me.CommandBarItem95.Name = "CommandBarItem95"
        '
        'SuperToolTip44
        '
        SuperToolTip44.FixedTooltipWidth = True
        ToolTipTitleItem44.Text = "Print Horizontal Lines"
        ToolTipItem44.LeftIndent = 6
        ToolTipItem44.Text = "Print horizontal grid lines."
        SuperToolTip44.Items.Add(ToolTipTitleItem44)
        SuperToolTip44.Items.Add(ToolTipItem44)
        SuperToolTip44.MaxWidth = 210
        Me.CommandBarItem95.SuperTip = SuperToolTip44
        '
        'CommandBarItem96
        '
        Me.CommandBarItem96.Caption = "Data Headers"
        Me.CommandBarItem96.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPivotGridDataHeaders
        Me.CommandBarItem96.Enabled = False
        Me.CommandBarItem96.Id = 118
        Me.CommandBarItem96.Name = "CommandBarItem96"
        '
        'SuperToolTip45
        '
        SuperToolTip45.FixedTooltipWidth = True
        ToolTipTitleItem45.Text = "Print Data Headers"
        ToolTipItem45.LeftIndent = 6
        ToolTipItem45.Text = "Print data field headers."
        SuperToolTip45.Items.Add(ToolTipTitleItem45)
        SuperToolTip45.Items.Add(ToolTipItem45)
        SuperToolTip45.MaxWidth = 210
        Me.CommandBarItem96.SuperTip = SuperToolTip45
        '
        'CommandBarItem97
        '
        Me.CommandBarItem97.Caption = "Column Headers"
        Me.CommandBarItem97.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPivotGridColumnHeaders
        Me.CommandBarItem97.Enabled = False
        Me.CommandBarItem97.Id = 119
        Me.CommandBarItem97.Name = "CommandBarItem97"
        '
        'SuperToolTip46
        '
        SuperToolTip46.FixedTooltipWidth = True
        ToolTipTitleItem46.Text = "Print Column Headers"
        ToolTipItem46.LeftIndent = 6
        ToolTipItem46.Text = "Print column field headers."
        SuperToolTip46.Items.Add(ToolTipTitleItem46)
        SuperToolTip46.Items.Add(ToolTipItem46)
        SuperToolTip46.MaxWidth = 210
        Me.CommandBarItem97.SuperTip = SuperToolTip46
        '
        'CommandBarItem98
        '
        Me.CommandBarItem98.Caption = "Row Headers"
        Me.CommandBarItem98.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowPivotGridRowHeaders
        Me.CommandBarItem98.Enabled = False
        Me.CommandBarItem98.Id = 120
        Me.CommandBarItem98.Name = "CommandBarItem98"
        '
        'SuperToolTip47
        '
        SuperToolTip47.FixedTooltipWidth = True
        ToolTipTitleItem47.Text = "Print Row Headers"
        ToolTipItem47.LeftIndent = 6
        ToolTipItem47.Text = "Print row field headers."
        SuperToolTip47.Items.Add(ToolTipTitleItem47)
        SuperToolTip47.Items.Add(ToolTipItem47)
        SuperToolTip47.MaxWidth = 210
        Me.CommandBarItem98.SuperTip = SuperToolTip47
        '
        'CommandBarItem99
        '
        Me.CommandBarItem99.Caption = "Column Area On Every Page"
        Me.CommandBarItem99.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RepeatPivotGridColumnArea
        Me.CommandBarItem99.Enabled = False
        Me.CommandBarItem99.Id = 121
        Me.CommandBarItem99.Name = "CommandBarItem99"
        Me.CommandBarItem99.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        '
        'SuperToolTip48
        '
        SuperToolTip48.FixedTooltipWidth = True
        ToolTipTitleItem48.Text = "Print Column Area On Every Page"
        ToolTipItem48.LeftIndent = 6
        ToolTipItem48.Text = "Print column area on every page."
        SuperToolTip48.Items.Add(ToolTipTitleItem48)
        SuperToolTip48.Items.Add(ToolTipItem48)
        SuperToolTip48.MaxWidth = 210
        Me.CommandBarItem99.SuperTip = SuperToolTip48
        '
        'CommandBarItem100
        '
        Me.CommandBarItem100.Caption = "Row Area On Every Page"
        Me.CommandBarItem100.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RepeatPivotGridRowArea
        Me.CommandBarItem100.Enabled = False
        Me.CommandBarItem100.Id = 122
        Me.CommandBarItem100.Name = "CommandBarItem100"
        Me.CommandBarItem100.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        '
        'SuperToolTip49
        '
        SuperToolTip49.FixedTooltipWidth = True
        ToolTipTitleItem49.Text = "Print Row Area On Every Page"
        ToolTipItem49.LeftIndent = 6
        ToolTipItem49.Text = "Print row area on every page."
        SuperToolTip49.Items.Add(ToolTipTitleItem49)
        SuperToolTip49.Items.Add(ToolTipItem49)
        SuperToolTip49.MaxWidth = 210
        Me.CommandBarItem100.SuperTip = SuperToolTip49
        '
        'CommandBarItem101
        '
        Me.CommandBarItem101.Caption = "Load.."
        Me.CommandBarItem101.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.LoadChartFromFile
        Me.CommandBarItem101.Enabled = False
        Me.CommandBarItem101.Id = 123
        Me.CommandBarItem101.Name = "CommandBarItem101"
        Me.CommandBarItem101.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        '
        'SuperToolTip50
        '
        SuperToolTip50.FixedTooltipWidth = True
        ToolTipTitleItem50.Text = "Load"
        ToolTipItem50.LeftIndent = 6
        ToolTipItem50.Text = "Load a chart from an XML file."
        SuperToolTip50.Items.Add(ToolTipTitleItem50)
        SuperToolTip50.Items.Add(ToolTipItem50)
        SuperToolTip50.MaxWidth = 210
        Me.CommandBarItem101.SuperTip = SuperToolTip50
        '
        'CommandBarItem102
        '
        Me.CommandBarItem102.Caption = "Save.."
        Me.CommandBarItem102.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SaveChartToFile
        Me.CommandBarItem102.Enabled = False
        Me.CommandBarItem102.Id = 124
        Me.CommandBarItem102.Name = "CommandBarItem102"
        Me.CommandBarItem102.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        '
        'SuperToolTip51
        '
        SuperToolTip51.FixedTooltipWidth = True
        ToolTipTitleItem51.Text = "Save"
        ToolTipItem51.LeftIndent = 6
        ToolTipItem51.Text = "Save a chart to an XML file."
        SuperToolTip51.Items.Add(ToolTipTitleItem51)
        SuperToolTip51.Items.Add(ToolTipItem51)
        SuperToolTip51.MaxWidth = 210
        Me.CommandBarItem102.SuperTip = SuperToolTip51
        '
        'CommandBarItem103
        '
        Me.CommandBarItem103.Caption = "Run Designer"
        Me.CommandBarItem103.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RunChartDesigner
        Me.CommandBarItem103.Enabled = False
        Me.CommandBarItem103.Id = 125
        Me.CommandBarItem103.Name = "CommandBarItem103"
        '
        'SuperToolTip52
        '
        SuperToolTip52.FixedTooltipWidth = True
        ToolTipTitleItem52.Text = "Run Designer"
        ToolTipItem52.LeftIndent = 6
        ToolTipItem52.Text = $"Run the Chart Designer that allows creating and editing properties of a chart and i" & $"ts elements."
        SuperToolTip52.Items.Add(ToolTipTitleItem52)
        SuperToolTip52.Items.Add(ToolTipItem52)
        SuperToolTip52.MaxWidth = 210
        Me.CommandBarItem103.SuperTip = SuperToolTip52
        '
        'CommandBarItem104
        '
        Me.CommandBarItem104.Caption = "Add Data Source"
        Me.CommandBarItem104.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddChartDataSource
        Me.CommandBarItem104.Enabled = False
        Me.CommandBarItem104.Id = 126
        Me.CommandBarItem104.Name = "CommandBarItem104"
        '
        'SuperToolTip53
        '
        SuperToolTip53.FixedTooltipWidth = True
        ToolTipTitleItem53.Text = "Add Data Source"
        ToolTipItem53.LeftIndent = 6
        ToolTipItem53.Text = "Set up a data source for a chart."
        SuperToolTip53.Items.Add(ToolTipTitleItem53)
        SuperToolTip53.Items.Add(ToolTipItem53)
        SuperToolTip53.MaxWidth = 210
        Me.CommandBarItem104.SuperTip = SuperToolTip53
        '
        'CommandBarItem105
        '
        Me.CommandBarItem105.ActAsDropDown = True
        Me.CommandBarItem105.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem105.Caption = "Palette"
        Me.CommandBarItem105.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ChangeChartPalette
        Me.CommandBarItem105.Enabled = False
        Me.CommandBarItem105.Id = 127
        Me.CommandBarItem105.Name = "CommandBarItem105"
        '
        'SuperToolTip54
        '
        SuperToolTip54.FixedTooltipWidth = True
        ToolTipTitleItem54.Text = "Palette"
        ToolTipItem54.LeftIndent = 6
        ToolTipItem54.Text = "Select a palette for painting a chart's series."
        SuperToolTip54.Items.Add(ToolTipTitleItem54)
        SuperToolTip54.Items.Add(ToolTipItem54)
        SuperToolTip54.MaxWidth = 210
        Me.CommandBarItem105.SuperTip = SuperToolTip54
        '
        'CommandBarItem106
        '
        Me.CommandBarItem106.ActAsDropDown = True
        Me.CommandBarItem106.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem106.Caption = "Bar"
        Me.CommandBarItem106.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddBarSeries
        Me.CommandBarItem106.Enabled = False
        Me.CommandBarItem106.Id = 128
        Me.CommandBarItem106.Name = "CommandBarItem106"
        '
        'SuperToolTip55
        '
        SuperToolTip55.FixedTooltipWidth = True
        ToolTipTitleItem55.Text = "Bar Series"
        ToolTipItem55.LeftIndent = 6
        ToolTipItem55.Text = "Add a bar series to display values as vertical columns grouped by categories."
        SuperToolTip55.Items.Add(ToolTipTitleItem55)
        SuperToolTip55.Items.Add(ToolTipItem55)
        SuperToolTip55.MaxWidth = 210
        Me.CommandBarItem106.SuperTip = SuperToolTip55
        '
        'CommandBarItem107
        '
        Me.CommandBarItem107.ActAsDropDown = True
        Me.CommandBarItem107.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem107.Caption = "Line"
        Me.CommandBarItem107.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddLineSeries
        Me.CommandBarItem107.Enabled = False
        Me.CommandBarItem107.Id = 129
        Me.CommandBarItem107.Name = "CommandBarItem107"
        '
        'SuperToolTip56
        '
        SuperToolTip56.FixedTooltipWidth = True
        ToolTipTitleItem56.Text = "Line Series"
        ToolTipItem56.LeftIndent = 6
        ToolTipItem56.Text = "Add a line series to show line trends over time or categories."
        SuperToolTip56.Items.Add(ToolTipTitleItem56)
        SuperToolTip56.Items.Add(ToolTipItem56)
        SuperToolTip56.MaxWidth = 210
        Me.CommandBarItem107.SuperTip = SuperToolTip56
        '
        'CommandBarItem108
        '
        Me.CommandBarItem108.ActAsDropDown = True
        Me.CommandBarItem108.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem108.Caption = "Area"
        Me.CommandBarItem108.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddAreaSeries
        Me.CommandBarItem108.Enabled = False
        Me.CommandBarItem108.Id = 130
        Me.CommandBarItem108.Name = "CommandBarItem108"
        '
        'SuperToolTip57
        '
        SuperToolTip57.FixedTooltipWidth = True
        ToolTipTitleItem57.Text = "Area Series"
        ToolTipItem57.LeftIndent = 6
        ToolTipItem57.Text = "Add an area series to display values as a filled area with peaks and hollows."
        SuperToolTip57.Items.Add(ToolTipTitleItem57)
        SuperToolTip57.Items.Add(ToolTipItem57)
        SuperToolTip57.MaxWidth = 210
        Me.CommandBarItem108.SuperTip = SuperToolTip57
        '
        'CommandBarItem109
        '
        Me.CommandBarItem109.ActAsDropDown = True
        Me.CommandBarItem109.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem109.Caption = "Range"
        Me.CommandBarItem109.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddRangeSeries
        Me.CommandBarItem109.Enabled = False
        Me.CommandBarItem109.Id = 131
        Me.CommandBarItem109.Name = "CommandBarItem109"
        '
        'SuperToolTip58
        '
        SuperToolTip58.FixedTooltipWidth = True
        ToolTipTitleItem58.Text = "Range Series"
        ToolTipItem58.LeftIndent = 6
        ToolTipItem58.Text = "Add a series to display a range of values with the minimum and maximum limits. "
        SuperToolTip58.Items.Add(ToolTipTitleItem58)
        SuperToolTip58.Items.Add(ToolTipItem58)
        SuperToolTip58.MaxWidth = 210
        Me.CommandBarItem109.SuperTip = SuperToolTip58
        '
        'CommandBarItem110
        '
        Me.CommandBarItem110.ActAsDropDown = True
        Me.CommandBarItem110.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem110.Caption = "Pie and Doughnut"
        Me.CommandBarItem110.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddPieAndDoughnutSeries
        Me.CommandBarItem110.Enabled = False
        Me.CommandBarItem110.Id = 132
        Me.CommandBarItem110.Name = "CommandBarItem110"
        '
        'SuperToolTip59
        '
        SuperToolTip59.FixedTooltipWidth = True
        ToolTipTitleItem59.Text = "Pie And Doughnut Series"
        ToolTipItem59.LeftIndent = 6
        ToolTipItem59.Text = $"Add a series to display the percentage values of different point arguments to compa" & $"re their significance."
        SuperToolTip59.Items.Add(ToolTipTitleItem59)
        SuperToolTip59.Items.Add(ToolTipItem59)
        SuperToolTip59.MaxWidth = 210
        Me.CommandBarItem110.SuperTip = SuperToolTip59
        '
        'CommandBarItem111
        '
        Me.CommandBarItem111.ActAsDropDown = True
        Me.CommandBarItem111.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem111.Caption = "Radar and Polar"
        Me.CommandBarItem111.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddRadarAndPolarSeries
        Me.CommandBarItem111.Enabled = False
        Me.CommandBarItem111.Id = 133
        Me.CommandBarItem111.Name = "CommandBarItem111"
        '
        'SuperToolTip60
        '
        SuperToolTip60.FixedTooltipWidth = True
        ToolTipTitleItem60.Text = "Radar And Polar Series"
        ToolTipItem60.LeftIndent = 6
        ToolTipItem60.Text = "Add a series to display values as a circular graph."
        SuperToolTip60.Items.Add(ToolTipTitleItem60)
        SuperToolTip60.Items.Add(ToolTipItem60)
        SuperToolTip60.MaxWidth = 210
        Me.CommandBarItem111.SuperTip = SuperToolTip60
        '
        'CommandBarItem112
        '
        Me.CommandBarItem112.ActAsDropDown = True
        Me.CommandBarItem112.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.CommandBarItem112.Caption = "Other Series"
        Me.CommandBarItem112.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.AddOtherSeries
        Me.CommandBarItem112.Enabled = False
        Me.CommandBarItem112.Id = 134
        Me.CommandBarItem112.Name = "CommandBarItem112"
        '
        'SuperToolTip61
        '
        SuperToolTip61.FixedTooltipWidth = True
        ToolTipTitleItem61.Text = "Other Series"
        ToolTipItem61.LeftIndent = 6
        ToolTipItem61.Text = "Choose a chart type to display your data."
        SuperToolTip61.Items.Add(ToolTipTitleItem61)
        SuperToolTip61.Items.Add(ToolTipItem61)
        SuperToolTip61.MaxWidth = 210
        Me.CommandBarItem112.SuperTip = SuperToolTip61
        '
        'CommandBarItem113
        '
        Me.CommandBarItem113.Caption = "Remove Series"
        Me.CommandBarItem113.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.RemoveChartSeries
        Me.CommandBarItem113.Enabled = False
        Me.CommandBarItem113.Id = 135
        Me.CommandBarItem113.Name = "CommandBarItem113"
    End Sub

End Class
