Partial Class FinishedReporting

    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart5()
        Dim SuperToolTip161 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem161 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem161 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip162 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem162 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem162 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip163 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem163 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem163 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip164 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem164 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem164 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip165 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem165 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem165 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip166 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem166 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem166 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip167 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem167 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem167 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip168 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem168 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem168 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip169 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem169 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem169 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip170 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem170 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem170 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip171 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem171 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem171 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip172 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem172 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem172 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip173 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem173 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem173 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip174 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem174 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem174 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip175 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem175 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem175 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip176 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem176 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem176 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip177 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem177 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem177 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip178 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem178 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem178 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip179 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem179 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem179 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip180 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem180 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem180 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip181 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem181 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem181 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip182 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem182 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem182 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip183 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem183 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem183 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip184 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem184 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem184 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip185 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem185 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem185 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip186 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem186 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem186 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip187 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem187 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem187 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip188 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem188 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem188 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip189 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem189 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem189 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip190 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem190 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem190 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip191 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem191 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem191 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip192 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem192 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem192 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip193 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem193 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem193 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip194 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem194 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem194 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip195 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem195 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem195 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip196 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem196 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem196 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        '
        'CommandBarItem113
        '
        SuperToolTip161.FixedTooltipWidth = True
        ToolTipTitleItem161.Text = "Remove Series"
        ToolTipItem161.LeftIndent = 6
        ToolTipItem161.Text = "Remove the selected series."
        SuperToolTip161.Items.Add(ToolTipTitleItem161)
        SuperToolTip161.Items.Add(ToolTipItem161)
        SuperToolTip161.MaxWidth = 210
        Me.CommandBarItem113.SuperTip = SuperToolTip161
        '
        'CommandBarItem114
        '
        Me.CommandBarItem114.Caption = "Add Text Annotation"
        Me.CommandBarItem114.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ChartAddTextAnnotation
        Me.CommandBarItem114.Enabled = False
        Me.CommandBarItem114.Id = 136
        Me.CommandBarItem114.Name = "CommandBarItem114"
        '
        'SuperToolTip162
        '
        SuperToolTip162.FixedTooltipWidth = True
        ToolTipTitleItem162.Text = "Add Text Annotation"
        ToolTipItem162.LeftIndent = 6
        ToolTipItem162.Text = "Add a text annotation to a chart."
        SuperToolTip162.Items.Add(ToolTipTitleItem162)
        SuperToolTip162.Items.Add(ToolTipItem162)
        SuperToolTip162.MaxWidth = 210
        Me.CommandBarItem114.SuperTip = SuperToolTip162
        '
        'CommandBarItem115
        '
        Me.CommandBarItem115.Caption = "Add Image Annotation"
        Me.CommandBarItem115.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ChartAddImageAnnotation
        Me.CommandBarItem115.Enabled = False
        Me.CommandBarItem115.Id = 137
        Me.CommandBarItem115.Name = "CommandBarItem115"
        '
        'SuperToolTip163
        '
        SuperToolTip163.FixedTooltipWidth = True
        ToolTipTitleItem163.Text = "Add Image Annotation"
        ToolTipItem163.LeftIndent = 6
        ToolTipItem163.Text = "Add an image annotation to a chart."
        SuperToolTip163.Items.Add(ToolTipTitleItem163)
        SuperToolTip163.Items.Add(ToolTipItem163)
        SuperToolTip163.MaxWidth = 210
        Me.CommandBarItem115.SuperTip = SuperToolTip163
        '
        'CommandBarItem116
        '
        Me.CommandBarItem116.Caption = "Remove Annotation"
        Me.CommandBarItem116.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ChartRemoveAnnotation
        Me.CommandBarItem116.Enabled = False
        Me.CommandBarItem116.Id = 138
        Me.CommandBarItem116.Name = "CommandBarItem116"
        '
        'SuperToolTip164
        '
        SuperToolTip164.FixedTooltipWidth = True
        ToolTipTitleItem164.Text = "Remove Annotation"
        ToolTipItem164.LeftIndent = 6
        ToolTipItem164.Text = "Remove the selected annotation."
        SuperToolTip164.Items.Add(ToolTipTitleItem164)
        SuperToolTip164.Items.Add(ToolTipItem164)
        SuperToolTip164.MaxWidth = 210
        Me.CommandBarItem116.SuperTip = SuperToolTip164
        '
        'CommandBarItem117
        '
        Me.CommandBarItem117.Caption = "Auto Module"
        Me.CommandBarItem117.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.BarCodeAutoModule
        Me.CommandBarItem117.Enabled = False
        Me.CommandBarItem117.Id = 139
        Me.CommandBarItem117.Name = "CommandBarItem117"
        '
        'SuperToolTip165
        '
        SuperToolTip165.FixedTooltipWidth = True
        ToolTipTitleItem165.Text = "Auto Module"
        ToolTipItem165.LeftIndent = 6
        ToolTipItem165.Text = "Auto Module"
        SuperToolTip165.Items.Add(ToolTipTitleItem165)
        SuperToolTip165.Items.Add(ToolTipItem165)
        SuperToolTip165.MaxWidth = 210
        Me.CommandBarItem117.SuperTip = SuperToolTip165
        '
        'CommandBarItem118
        '
        Me.CommandBarItem118.Caption = "Show Text"
        Me.CommandBarItem118.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.BarCodeShowText
        Me.CommandBarItem118.Enabled = False
        Me.CommandBarItem118.Id = 140
        Me.CommandBarItem118.Name = "CommandBarItem118"
        '
        'SuperToolTip166
        '
        SuperToolTip166.FixedTooltipWidth = True
        ToolTipTitleItem166.Text = "Show Text"
        ToolTipItem166.LeftIndent = 6
        ToolTipItem166.Text = "Show Text"
        SuperToolTip166.Items.Add(ToolTipTitleItem166)
        SuperToolTip166.Items.Add(ToolTipItem166)
        SuperToolTip166.MaxWidth = 210
        Me.CommandBarItem118.SuperTip = SuperToolTip166
        '
        'CommandBarItem119
        '
        Me.CommandBarItem119.Caption = "Fit Bounds To Text"
        Me.CommandBarItem119.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.FitBoundsToText
        Me.CommandBarItem119.Enabled = False
        Me.CommandBarItem119.Id = 141
        Me.CommandBarItem119.Name = "CommandBarItem119"
        '
        'SuperToolTip167
        '
        SuperToolTip167.FixedTooltipWidth = True
        ToolTipTitleItem167.Text = "Fit Bounds To Text"
        ToolTipItem167.LeftIndent = 6
        ToolTipItem167.Text = "Adjust the size of the selected controls to fit their text."
        SuperToolTip167.Items.Add(ToolTipTitleItem167)
        SuperToolTip167.Items.Add(ToolTipItem167)
        SuperToolTip167.MaxWidth = 210
        Me.CommandBarItem119.SuperTip = SuperToolTip167
        '
        'CommandBarItem120
        '
        Me.CommandBarItem120.Caption = "Fit Text To Bounds"
        Me.CommandBarItem120.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.FitTextToBounds
        Me.CommandBarItem120.Enabled = False
        Me.CommandBarItem120.Id = 142
        Me.CommandBarItem120.Name = "CommandBarItem120"
        '
        'SuperToolTip168
        '
        SuperToolTip168.FixedTooltipWidth = True
        ToolTipTitleItem168.Text = "Fit Text To Bounds"
        ToolTipItem168.LeftIndent = 6
        ToolTipItem168.Text = "Adjust the font size of the selected controls to fit their entire area."
        SuperToolTip168.Items.Add(ToolTipTitleItem168)
        SuperToolTip168.Items.Add(ToolTipItem168)
        SuperToolTip168.MaxWidth = 210
        Me.CommandBarItem120.SuperTip = SuperToolTip168
        '
        'CommandBarCheckItem3
        '
        Me.CommandBarCheckItem3.Caption = "Auto Width"
        Me.CommandBarCheckItem3.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem3.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.LabelAutoWidth
        Me.CommandBarCheckItem3.Enabled = False
        Me.CommandBarCheckItem3.Id = 143
        Me.CommandBarCheckItem3.Name = "CommandBarCheckItem3"
        '
        'SuperToolTip169
        '
        SuperToolTip169.FixedTooltipWidth = True
        ToolTipTitleItem169.Text = "Auto Width"
        ToolTipItem169.LeftIndent = 6
        ToolTipItem169.Text = "Enable the selected controls to adjust their width to fit their content."
        SuperToolTip169.Items.Add(ToolTipTitleItem169)
        SuperToolTip169.Items.Add(ToolTipItem169)
        SuperToolTip169.MaxWidth = 210
        Me.CommandBarCheckItem3.SuperTip = SuperToolTip169
        '
        'CommandBarCheckItem4
        '
        Me.CommandBarCheckItem4.Caption = "Word Wrap"
        Me.CommandBarCheckItem4.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem4.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.LabelWordWrap
        Me.CommandBarCheckItem4.Enabled = False
        Me.CommandBarCheckItem4.Id = 144
        Me.CommandBarCheckItem4.Name = "CommandBarCheckItem4"
        '
        'SuperToolTip170
        '
        SuperToolTip170.FixedTooltipWidth = True
        ToolTipTitleItem170.Text = "Word Wrap"
        ToolTipItem170.LeftIndent = 6
        ToolTipItem170.Text = "Enable the selected controls to wrap their text if it does not fit a line."
        SuperToolTip170.Items.Add(ToolTipTitleItem170)
        SuperToolTip170.Items.Add(ToolTipItem170)
        SuperToolTip170.MaxWidth = 210
        Me.CommandBarCheckItem4.SuperTip = SuperToolTip170
        '
        'CommandBarCheckItem5
        '
        Me.CommandBarCheckItem5.Caption = "Can Shrink"
        Me.CommandBarCheckItem5.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem5.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.LabelCanShrink
        Me.CommandBarCheckItem5.Enabled = False
        Me.CommandBarCheckItem5.Id = 145
        Me.CommandBarCheckItem5.Name = "CommandBarCheckItem5"
        '
        'SuperToolTip171
        '
        SuperToolTip171.FixedTooltipWidth = True
        ToolTipTitleItem171.Text = "Can Shrink"
        ToolTipItem171.LeftIndent = 6
        ToolTipItem171.Text = "Enable the selected controls to decrease their height to fit their content."
        SuperToolTip171.Items.Add(ToolTipTitleItem171)
        SuperToolTip171.Items.Add(ToolTipItem171)
        SuperToolTip171.MaxWidth = 210
        Me.CommandBarCheckItem5.SuperTip = SuperToolTip171
        '
        'CommandBarCheckItem6
        '
        Me.CommandBarCheckItem6.Caption = "Can Grow"
        Me.CommandBarCheckItem6.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem6.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.LabelCanGrow
        Me.CommandBarCheckItem6.Enabled = False
        Me.CommandBarCheckItem6.Id = 146
        Me.CommandBarCheckItem6.Name = "CommandBarCheckItem6"
        '
        'SuperToolTip172
        '
        SuperToolTip172.FixedTooltipWidth = True
        ToolTipTitleItem172.Text = "Can Grow"
        ToolTipItem172.LeftIndent = 6
        ToolTipItem172.Text = "Enable the selected controls to increase their height to fit their content."
        SuperToolTip172.Items.Add(ToolTipTitleItem172)
        SuperToolTip172.Items.Add(ToolTipItem172)
        SuperToolTip172.MaxWidth = 210
        Me.CommandBarCheckItem6.SuperTip = SuperToolTip172
        '
        'CommandBarCheckItem7
        '
        Me.CommandBarCheckItem7.Caption = "Auto Width"
        Me.CommandBarCheckItem7.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem7.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.TableCellAutoWidth
        Me.CommandBarCheckItem7.Enabled = False
        Me.CommandBarCheckItem7.Id = 147
        Me.CommandBarCheckItem7.Name = "CommandBarCheckItem7"
        '
        'SuperToolTip173
        '
        SuperToolTip173.FixedTooltipWidth = True
        ToolTipTitleItem173.Text = "Cell Auto Width"
        ToolTipItem173.LeftIndent = 6
        ToolTipItem173.Text = "Automatically adjust the cell width depending on the current font size."
        SuperToolTip173.Items.Add(ToolTipTitleItem173)
        SuperToolTip173.Items.Add(ToolTipItem173)
        SuperToolTip173.MaxWidth = 210
        Me.CommandBarCheckItem7.SuperTip = SuperToolTip173
        '
        'CommandBarCheckItem8
        '
        Me.CommandBarCheckItem8.Caption = "Auto Height"
        Me.CommandBarCheckItem8.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        Me.CommandBarCheckItem8.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.TableCellAutoHeight
        Me.CommandBarCheckItem8.Enabled = False
        Me.CommandBarCheckItem8.Id = 148
        Me.CommandBarCheckItem8.Name = "CommandBarCheckItem8"
        '
        'SuperToolTip174
        '
        SuperToolTip174.FixedTooltipWidth = True
        ToolTipTitleItem174.Text = "Cell Auto Height"
        ToolTipItem174.LeftIndent = 6
        ToolTipItem174.Text = "Automatically adjust the cell height depending on the current font size."
        SuperToolTip174.Items.Add(ToolTipTitleItem174)
        SuperToolTip174.Items.Add(ToolTipItem174)
        SuperToolTip174.MaxWidth = 210
        Me.CommandBarCheckItem8.SuperTip = SuperToolTip174
        '
        'CommandBarItem121
        '
        Me.CommandBarItem121.Caption = "Add Data Source"
        Me.CommandBarItem121.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.SparklineEditDataSource
        Me.CommandBarItem121.Enabled = False
        Me.CommandBarItem121.Id = 149
        Me.CommandBarItem121.Name = "CommandBarItem121"
        '
        'SuperToolTip175
        '
        SuperToolTip175.FixedTooltipWidth = True
        ToolTipTitleItem175.Text = "Add Data Source"
        ToolTipItem175.LeftIndent = 6
        ToolTipItem175.Text = "Set up a data source for a sparkline."
        SuperToolTip175.Items.Add(ToolTipTitleItem175)
        SuperToolTip175.Items.Add(ToolTipItem175)
        SuperToolTip175.MaxWidth = 210
        Me.CommandBarItem121.SuperTip = SuperToolTip175
        '
        'CommandBarItem122
        '
        Me.CommandBarItem122.Caption = "Flat Light"
        Me.CommandBarItem122.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.GaugeThemeFlatLight
        Me.CommandBarItem122.Enabled = False
        Me.CommandBarItem122.Id = 150
        Me.CommandBarItem122.Name = "CommandBarItem122"
        '
        'SuperToolTip176
        '
        SuperToolTip176.FixedTooltipWidth = True
        ToolTipTitleItem176.Text = "Flat Light Theme"
        ToolTipItem176.LeftIndent = 6
        ToolTipItem176.Text = "Set the Flat Light color theme for a gauge."
        SuperToolTip176.Items.Add(ToolTipTitleItem176)
        SuperToolTip176.Items.Add(ToolTipItem176)
        SuperToolTip176.MaxWidth = 210
        Me.CommandBarItem122.SuperTip = SuperToolTip176
        '
        'CommandBarItem123
        '
        Me.CommandBarItem123.Caption = "Flat Dark"
        Me.CommandBarItem123.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.GaugeThemeFlatDark
        Me.CommandBarItem123.Enabled = False
        Me.CommandBarItem123.Id = 151
        Me.CommandBarItem123.Name = "CommandBarItem123"
        '
        'SuperToolTip177
        '
        SuperToolTip177.FixedTooltipWidth = True
        ToolTipTitleItem177.Text = "Flat Dark Theme"
        ToolTipItem177.LeftIndent = 6
        ToolTipItem177.Text = "Set the Flat Dark color theme for a gauge."
        SuperToolTip177.Items.Add(ToolTipTitleItem177)
        SuperToolTip177.Items.Add(ToolTipItem177)
        SuperToolTip177.MaxWidth = 210
        Me.CommandBarItem123.SuperTip = SuperToolTip177
        '
        'CommandBarItem124
        '
        Me.CommandBarItem124.Caption = "Stretch"
        Me.CommandBarItem124.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShapeStretch
        Me.CommandBarItem124.Enabled = False
        Me.CommandBarItem124.Id = 152
        Me.CommandBarItem124.Name = "CommandBarItem124"
        '
        'SuperToolTip178
        '
        SuperToolTip178.FixedTooltipWidth = True
        ToolTipTitleItem178.Text = "Stretch"
        ToolTipItem178.LeftIndent = 6
        ToolTipItem178.Text = "Stretch a shape to fill its entire area when it is rotated."
        SuperToolTip178.Items.Add(ToolTipTitleItem178)
        SuperToolTip178.Items.Add(ToolTipItem178)
        SuperToolTip178.MaxWidth = 210
        Me.CommandBarItem124.SuperTip = SuperToolTip178
        '
        'XrDesignBarButtonGroup1
        '
        Me.XrDesignBarButtonGroup1.Id = 155
        Me.XrDesignBarButtonGroup1.ItemLinks.Add(Me.BarEditItem1)
        Me.XrDesignBarButtonGroup1.ItemLinks.Add(Me.BarEditItem2)
        Me.XrDesignBarButtonGroup1.Name = "XrDesignBarButtonGroup1"
        '
        'XrDesignBarButtonGroup2
        '
        Me.XrDesignBarButtonGroup2.Id = 156
        Me.XrDesignBarButtonGroup2.ItemLinks.Add(Me.CommandBarItem17)
        Me.XrDesignBarButtonGroup2.ItemLinks.Add(Me.CommandBarItem18)
        Me.XrDesignBarButtonGroup2.ItemLinks.Add(Me.CommandBarItem19)
        Me.XrDesignBarButtonGroup2.ItemLinks.Add(Me.CommandBarItem24)
        Me.XrDesignBarButtonGroup2.Name = "XrDesignBarButtonGroup2"
        '
        'XrDesignBarButtonGroup3
        '
        Me.XrDesignBarButtonGroup3.Id = 157
        Me.XrDesignBarButtonGroup3.ItemLinks.Add(Me.CommandColorBarItem2)
        Me.XrDesignBarButtonGroup3.ItemLinks.Add(Me.CommandColorBarItem1)
        Me.XrDesignBarButtonGroup3.Name = "XrDesignBarButtonGroup3"
        '
        'XrDesignBarButtonGroup4
        '
        Me.XrDesignBarButtonGroup4.Id = 158
        Me.XrDesignBarButtonGroup4.ItemLinks.Add(Me.CommandBarItem25)
        Me.XrDesignBarButtonGroup4.ItemLinks.Add(Me.CommandBarItem26)
        Me.XrDesignBarButtonGroup4.ItemLinks.Add(Me.CommandBarItem27)
        Me.XrDesignBarButtonGroup4.Name = "XrDesignBarButtonGroup4"
        '
        'XrDesignBarButtonGroup5
        '
        Me.XrDesignBarButtonGroup5.Id = 159
        Me.XrDesignBarButtonGroup5.ItemLinks.Add(Me.CommandBarItem20)
        Me.XrDesignBarButtonGroup5.ItemLinks.Add(Me.CommandBarItem21)
        Me.XrDesignBarButtonGroup5.ItemLinks.Add(Me.CommandBarItem22)
        Me.XrDesignBarButtonGroup5.ItemLinks.Add(Me.CommandBarItem23)
        Me.XrDesignBarButtonGroup5.Name = "XrDesignBarButtonGroup5"
        '
        'XrDesignBarButtonGroup6
        '
        Me.XrDesignBarButtonGroup6.Id = 160
        Me.XrDesignBarButtonGroup6.ItemLinks.Add(Me.CommandBarItem32)
        Me.XrDesignBarButtonGroup6.ItemLinks.Add(Me.CommandBarItem33)
        Me.XrDesignBarButtonGroup6.Name = "XrDesignBarButtonGroup6"
        '
        'XrDesignBarButtonGroup7
        '
        Me.XrDesignBarButtonGroup7.Id = 161
        Me.XrDesignBarButtonGroup7.ItemLinks.Add(Me.CommandBarItem34)
        Me.XrDesignBarButtonGroup7.ItemLinks.Add(Me.CommandBarItem35)
        Me.XrDesignBarButtonGroup7.ItemLinks.Add(Me.CommandBarItem36)
        Me.XrDesignBarButtonGroup7.ItemLinks.Add(Me.CommandBarItem37)
        Me.XrDesignBarButtonGroup7.Name = "XrDesignBarButtonGroup7"
        '
        'XrDesignBarButtonGroup8
        '
        Me.XrDesignBarButtonGroup8.Id = 162
        Me.XrDesignBarButtonGroup8.ItemLinks.Add(Me.CommandColorBarItem3)
        Me.XrDesignBarButtonGroup8.ItemLinks.Add(Me.CommandBarItem38)
        Me.XrDesignBarButtonGroup8.ItemLinks.Add(Me.CommandBarEditItem5)
        Me.XrDesignBarButtonGroup8.Name = "XrDesignBarButtonGroup8"
        '
        'XrDesignBarButtonGroup9
        '
        Me.XrDesignBarButtonGroup9.Id = 163
        Me.XrDesignBarButtonGroup9.ItemLinks.Add(Me.CommandBarItem40)
        Me.XrDesignBarButtonGroup9.ItemLinks.Add(Me.CommandBarItem41)
        Me.XrDesignBarButtonGroup9.ItemLinks.Add(Me.CommandBarItem42)
        Me.XrDesignBarButtonGroup9.Name = "XrDesignBarButtonGroup9"
        '
        'XrDesignBarButtonGroup10
        '
        Me.XrDesignBarButtonGroup10.Id = 164
        Me.XrDesignBarButtonGroup10.ItemLinks.Add(Me.CommandBarItem43)
        Me.XrDesignBarButtonGroup10.ItemLinks.Add(Me.CommandBarItem44)
        Me.XrDesignBarButtonGroup10.ItemLinks.Add(Me.CommandBarItem45)
        Me.XrDesignBarButtonGroup10.Name = "XrDesignBarButtonGroup10"
        '
        'XrDesignBarButtonGroup11
        '
        Me.XrDesignBarButtonGroup11.Id = 165
        Me.XrDesignBarButtonGroup11.ItemLinks.Add(Me.CommandBarItem50)
        Me.XrDesignBarButtonGroup11.ItemLinks.Add(Me.CommandBarItem51)
        Me.XrDesignBarButtonGroup11.ItemLinks.Add(Me.CommandBarItem52)
        Me.XrDesignBarButtonGroup11.ItemLinks.Add(Me.CommandBarItem53)
        Me.XrDesignBarButtonGroup11.Name = "XrDesignBarButtonGroup11"
        '
        'XrDesignBarButtonGroup12
        '
        Me.XrDesignBarButtonGroup12.Id = 166
        Me.XrDesignBarButtonGroup12.ItemLinks.Add(Me.CommandBarItem46)
        Me.XrDesignBarButtonGroup12.ItemLinks.Add(Me.CommandBarItem48)
        Me.XrDesignBarButtonGroup12.ItemLinks.Add(Me.CommandBarItem49)
        Me.XrDesignBarButtonGroup12.Name = "XrDesignBarButtonGroup12"
        '
        'XrDesignBarButtonGroup13
        '
        Me.XrDesignBarButtonGroup13.Id = 167
        Me.XrDesignBarButtonGroup13.ItemLinks.Add(Me.CommandBarItem54)
        Me.XrDesignBarButtonGroup13.ItemLinks.Add(Me.CommandBarItem55)
        Me.XrDesignBarButtonGroup13.ItemLinks.Add(Me.CommandBarItem56)
        Me.XrDesignBarButtonGroup13.ItemLinks.Add(Me.CommandBarItem57)
        Me.XrDesignBarButtonGroup13.Name = "XrDesignBarButtonGroup13"
        '
        'XrDesignBarButtonGroup14
        '
        Me.XrDesignBarButtonGroup14.Id = 168
        Me.XrDesignBarButtonGroup14.ItemLinks.Add(Me.CommandBarItem58)
        Me.XrDesignBarButtonGroup14.ItemLinks.Add(Me.CommandBarItem59)
        Me.XrDesignBarButtonGroup14.Name = "XrDesignBarButtonGroup14"
        '
        'PrintPreviewBarItem1
        '
        Me.PrintPreviewBarItem1.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem1.Caption = "Editing Fields"
        Me.PrintPreviewBarItem1.Command = DevExpress.XtraPrinting.PrintingSystemCommand.HighlightEditingFields
        Me.PrintPreviewBarItem1.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem1.Enabled = False
        Me.PrintPreviewBarItem1.Id = 169
        Me.PrintPreviewBarItem1.Name = "PrintPreviewBarItem1"
        '
        'SuperToolTip179
        '
        SuperToolTip179.FixedTooltipWidth = True
        ToolTipTitleItem179.Text = "Highlight Editing Fields"
        ToolTipItem179.LeftIndent = 6
        ToolTipItem179.Text = "Highlight all editing fields to quickly discover which of the document elements a" &
    "re editable."
        SuperToolTip179.Items.Add(ToolTipTitleItem179)
        SuperToolTip179.Items.Add(ToolTipItem179)
        SuperToolTip179.MaxWidth = 210
        Me.PrintPreviewBarItem1.SuperTip = SuperToolTip179
        '
        'PrintPreviewBarItem2
        '
        Me.PrintPreviewBarItem2.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem2.Caption = "Bookmarks"
        Me.PrintPreviewBarItem2.Command = DevExpress.XtraPrinting.PrintingSystemCommand.DocumentMap
        Me.PrintPreviewBarItem2.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem2.Enabled = False
        Me.PrintPreviewBarItem2.Id = 170
        Me.PrintPreviewBarItem2.Name = "PrintPreviewBarItem2"
        '
        'SuperToolTip180
        '
        SuperToolTip180.FixedTooltipWidth = True
        ToolTipTitleItem180.Text = "Document Map"
        ToolTipItem180.LeftIndent = 6
        ToolTipItem180.Text = "Open the Document Map, which allows you to navigate through a structural view of" &
    " the document."
        SuperToolTip180.Items.Add(ToolTipTitleItem180)
        SuperToolTip180.Items.Add(ToolTipItem180)
        SuperToolTip180.MaxWidth = 210
        Me.PrintPreviewBarItem2.SuperTip = SuperToolTip180
        '
        'PrintPreviewBarItem3
        '
        Me.PrintPreviewBarItem3.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem3.Caption = "Parameters"
        Me.PrintPreviewBarItem3.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Parameters
        Me.PrintPreviewBarItem3.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem3.Enabled = False
        Me.PrintPreviewBarItem3.Id = 171
        Me.PrintPreviewBarItem3.Name = "PrintPreviewBarItem3"
        '
        'SuperToolTip181
        '
        SuperToolTip181.FixedTooltipWidth = True
        ToolTipTitleItem181.Text = "Parameters"
        ToolTipItem181.LeftIndent = 6
        ToolTipItem181.Text = "Open the Parameters pane, which allows you to enter values for report parameters" &
    "."
        SuperToolTip181.Items.Add(ToolTipTitleItem181)
        SuperToolTip181.Items.Add(ToolTipItem181)
        SuperToolTip181.MaxWidth = 210
        Me.PrintPreviewBarItem3.SuperTip = SuperToolTip181
        '
        'PrintPreviewBarItem4
        '
        Me.PrintPreviewBarItem4.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem4.Caption = "Find"
        Me.PrintPreviewBarItem4.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Find
        Me.PrintPreviewBarItem4.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem4.Enabled = False
        Me.PrintPreviewBarItem4.Id = 172
        Me.PrintPreviewBarItem4.Name = "PrintPreviewBarItem4"
        '
        'SuperToolTip182
        '
        SuperToolTip182.FixedTooltipWidth = True
        ToolTipTitleItem182.Text = "Find"
        ToolTipItem182.LeftIndent = 6
        ToolTipItem182.Text = "Show the Find dialog to find text in the document."
        SuperToolTip182.Items.Add(ToolTipTitleItem182)
        SuperToolTip182.Items.Add(ToolTipItem182)
        SuperToolTip182.MaxWidth = 210
        Me.PrintPreviewBarItem4.SuperTip = SuperToolTip182
        '
        'PrintPreviewBarItem5
        '
        Me.PrintPreviewBarItem5.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem5.Caption = "Thumbnails"
        Me.PrintPreviewBarItem5.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Thumbnails
        Me.PrintPreviewBarItem5.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem5.Enabled = False
        Me.PrintPreviewBarItem5.Id = 173
        Me.PrintPreviewBarItem5.Name = "PrintPreviewBarItem5"
        '
        'SuperToolTip183
        '
        SuperToolTip183.FixedTooltipWidth = True
        ToolTipTitleItem183.Text = "Thumbnails"
        ToolTipItem183.LeftIndent = 6
        ToolTipItem183.Text = "Open the Thumbnails, which allows you to navigate through the document."
        SuperToolTip183.Items.Add(ToolTipTitleItem183)
        SuperToolTip183.Items.Add(ToolTipItem183)
        SuperToolTip183.MaxWidth = 210
        Me.PrintPreviewBarItem5.SuperTip = SuperToolTip183
        '
        'PrintPreviewBarItem7
        '
        Me.PrintPreviewBarItem7.Caption = "Print"
        Me.PrintPreviewBarItem7.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Print
        Me.PrintPreviewBarItem7.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem7.Enabled = False
        Me.PrintPreviewBarItem7.Id = 175
        Me.PrintPreviewBarItem7.Name = "PrintPreviewBarItem7"
        '
        'SuperToolTip184
        '
        SuperToolTip184.FixedTooltipWidth = True
        ToolTipTitleItem184.Text = "Print (Ctrl+P)"
        ToolTipItem184.LeftIndent = 6
        ToolTipItem184.Text = "Select a printer, number of copies and other printing options before printing."
        SuperToolTip184.Items.Add(ToolTipTitleItem184)
        SuperToolTip184.Items.Add(ToolTipItem184)
        SuperToolTip184.MaxWidth = 210
        Me.PrintPreviewBarItem7.SuperTip = SuperToolTip184
        '
        'PrintPreviewBarItem8
        '
        Me.PrintPreviewBarItem8.Caption = "Quick Print"
        Me.PrintPreviewBarItem8.Command = DevExpress.XtraPrinting.PrintingSystemCommand.PrintDirect
        Me.PrintPreviewBarItem8.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem8.Enabled = False
        Me.PrintPreviewBarItem8.Id = 176
        Me.PrintPreviewBarItem8.Name = "PrintPreviewBarItem8"
        '
        'SuperToolTip185
        '
        SuperToolTip185.FixedTooltipWidth = True
        ToolTipTitleItem185.Text = "Quick Print"
        ToolTipItem185.LeftIndent = 6
        ToolTipItem185.Text = "Send the document directly to the default printer without making changes."
        SuperToolTip185.Items.Add(ToolTipTitleItem185)
        SuperToolTip185.Items.Add(ToolTipItem185)
        SuperToolTip185.MaxWidth = 210
        Me.PrintPreviewBarItem8.SuperTip = SuperToolTip185
        '
        'PrintPreviewBarItem9
        '
        Me.PrintPreviewBarItem9.Caption = "Custom Margins.."
        Me.PrintPreviewBarItem9.Command = DevExpress.XtraPrinting.PrintingSystemCommand.PageSetup
        Me.PrintPreviewBarItem9.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem9.Enabled = False
        Me.PrintPreviewBarItem9.Id = 177
        Me.PrintPreviewBarItem9.Name = "PrintPreviewBarItem9"
        '
        'SuperToolTip186
        '
        SuperToolTip186.FixedTooltipWidth = True
        ToolTipTitleItem186.Text = "Page Setup"
        ToolTipItem186.LeftIndent = 6
        ToolTipItem186.Text = "Show the Page Setup dialog."
        SuperToolTip186.Items.Add(ToolTipTitleItem186)
        SuperToolTip186.Items.Add(ToolTipItem186)
        SuperToolTip186.MaxWidth = 210
        Me.PrintPreviewBarItem9.SuperTip = SuperToolTip186
        '
        'PrintPreviewBarItem11
        '
        Me.PrintPreviewBarItem11.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.PrintPreviewBarItem11.Caption = "Scale"
        Me.PrintPreviewBarItem11.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Scale
        Me.PrintPreviewBarItem11.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem11.Enabled = False
        Me.PrintPreviewBarItem11.Id = 179
        Me.PrintPreviewBarItem11.Name = "PrintPreviewBarItem11"
        '
        'SuperToolTip187
        '
        SuperToolTip187.FixedTooltipWidth = True
        ToolTipTitleItem187.Text = "Scale"
        ToolTipItem187.LeftIndent = 6
        ToolTipItem187.Text = "Stretch or shrink the printed output to a percentage of its actual size."
        SuperToolTip187.Items.Add(ToolTipTitleItem187)
        SuperToolTip187.Items.Add(ToolTipItem187)
        SuperToolTip187.MaxWidth = 210
        Me.PrintPreviewBarItem11.SuperTip = SuperToolTip187
        '
        'PrintPreviewBarItem12
        '
        Me.PrintPreviewBarItem12.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem12.Caption = "Pointer"
        Me.PrintPreviewBarItem12.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Pointer
        Me.PrintPreviewBarItem12.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem12.Enabled = False
        Me.PrintPreviewBarItem12.GroupIndex = 1
        Me.PrintPreviewBarItem12.Id = 180
        Me.PrintPreviewBarItem12.Name = "PrintPreviewBarItem12"
        Me.PrintPreviewBarItem12.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
        '
        'SuperToolTip188
        '
        SuperToolTip188.FixedTooltipWidth = True
        ToolTipTitleItem188.Text = "Mouse Pointer"
        ToolTipItem188.LeftIndent = 6
        ToolTipItem188.Text = "Show the mouse pointer."
        SuperToolTip188.Items.Add(ToolTipTitleItem188)
        SuperToolTip188.Items.Add(ToolTipItem188)
        SuperToolTip188.MaxWidth = 210
        Me.PrintPreviewBarItem12.SuperTip = SuperToolTip188
        '
        'PrintPreviewBarItem13
        '
        Me.PrintPreviewBarItem13.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem13.Caption = "Hand Tool"
        Me.PrintPreviewBarItem13.Command = DevExpress.XtraPrinting.PrintingSystemCommand.HandTool
        Me.PrintPreviewBarItem13.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem13.Enabled = False
        Me.PrintPreviewBarItem13.GroupIndex = 1
        Me.PrintPreviewBarItem13.Id = 181
        Me.PrintPreviewBarItem13.Name = "PrintPreviewBarItem13"
        Me.PrintPreviewBarItem13.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
        '
        'SuperToolTip189
        '
        SuperToolTip189.FixedTooltipWidth = True
        ToolTipTitleItem189.Text = "Hand Tool"
        ToolTipItem189.LeftIndent = 6
        ToolTipItem189.Text = "Invoke the Hand tool to manually scroll through pages."
        SuperToolTip189.Items.Add(ToolTipTitleItem189)
        SuperToolTip189.Items.Add(ToolTipItem189)
        SuperToolTip189.MaxWidth = 210
        Me.PrintPreviewBarItem13.SuperTip = SuperToolTip189
        '
        'PrintPreviewBarItem14
        '
        Me.PrintPreviewBarItem14.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.Check
        Me.PrintPreviewBarItem14.Caption = "Magnifier"
        Me.PrintPreviewBarItem14.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Magnifier
        Me.PrintPreviewBarItem14.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem14.Enabled = False
        Me.PrintPreviewBarItem14.GroupIndex = 1
        Me.PrintPreviewBarItem14.Id = 182
        Me.PrintPreviewBarItem14.Name = "PrintPreviewBarItem14"
        Me.PrintPreviewBarItem14.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
        '
        'SuperToolTip190
        '
        SuperToolTip190.FixedTooltipWidth = True
        ToolTipTitleItem190.Text = "Magnifier"
        ToolTipItem190.LeftIndent = 6
        ToolTipItem190.Text = "Invoke the Magnifier tool." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Clicking once on a document zo" &
    "oms it so that a single page becomes entirely visible, while clicking another ti" &
    "me zooms it to 100% of the normal size."
        SuperToolTip190.Items.Add(ToolTipTitleItem190)
        SuperToolTip190.Items.Add(ToolTipItem190)
        SuperToolTip190.MaxWidth = 210
        Me.PrintPreviewBarItem14.SuperTip = SuperToolTip190
        '
        'PrintPreviewBarItem15
        '
        Me.PrintPreviewBarItem15.Caption = "Zoom Out"
        Me.PrintPreviewBarItem15.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ZoomOut
        Me.PrintPreviewBarItem15.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem15.Enabled = False
        Me.PrintPreviewBarItem15.Id = 183
        Me.PrintPreviewBarItem15.Name = "PrintPreviewBarItem15"
        '
        'SuperToolTip191
        '
        SuperToolTip191.FixedTooltipWidth = True
        ToolTipTitleItem191.Text = "Zoom Out"
        ToolTipItem191.LeftIndent = 6
        ToolTipItem191.Text = "Zoom out to see more of the page at a reduced size."
        SuperToolTip191.Items.Add(ToolTipTitleItem191)
        SuperToolTip191.Items.Add(ToolTipItem191)
        SuperToolTip191.MaxWidth = 210
        Me.PrintPreviewBarItem15.SuperTip = SuperToolTip191
        '
        'PrintPreviewBarItem16
        '
        Me.PrintPreviewBarItem16.Caption = "Zoom In"
        Me.PrintPreviewBarItem16.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ZoomIn
        Me.PrintPreviewBarItem16.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem16.Enabled = False
        Me.PrintPreviewBarItem16.Id = 184
        Me.PrintPreviewBarItem16.Name = "PrintPreviewBarItem16"
        '
        'SuperToolTip192
        '
        SuperToolTip192.FixedTooltipWidth = True
        ToolTipTitleItem192.Text = "Zoom In"
        ToolTipItem192.LeftIndent = 6
        ToolTipItem192.Text = "Zoom in to get a close-up view of the document."
        SuperToolTip192.Items.Add(ToolTipTitleItem192)
        SuperToolTip192.Items.Add(ToolTipItem192)
        SuperToolTip192.MaxWidth = 210
        Me.PrintPreviewBarItem16.SuperTip = SuperToolTip192
        '
        'PrintPreviewBarItem17
        '
        Me.PrintPreviewBarItem17.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        Me.PrintPreviewBarItem17.Caption = "Zoom"
        Me.PrintPreviewBarItem17.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Zoom
        Me.PrintPreviewBarItem17.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem17.Enabled = False
        Me.PrintPreviewBarItem17.Id = 185
        Me.PrintPreviewBarItem17.Name = "PrintPreviewBarItem17"
        '
        'SuperToolTip193
        '
        SuperToolTip193.FixedTooltipWidth = True
        ToolTipTitleItem193.Text = "Zoom"
        ToolTipItem193.LeftIndent = 6
        ToolTipItem193.Text = "Change the zoom level of the document preview."
        SuperToolTip193.Items.Add(ToolTipTitleItem193)
        SuperToolTip193.Items.Add(ToolTipItem193)
        SuperToolTip193.MaxWidth = 210
        Me.PrintPreviewBarItem17.SuperTip = SuperToolTip193
        '
        'PrintPreviewBarItem18
        '
        Me.PrintPreviewBarItem18.Caption = "First Page"
        Me.PrintPreviewBarItem18.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ShowFirstPage
        Me.PrintPreviewBarItem18.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem18.Enabled = False
        Me.PrintPreviewBarItem18.Id = 186
        Me.PrintPreviewBarItem18.Name = "PrintPreviewBarItem18"
        '
        'SuperToolTip194
        '
        SuperToolTip194.FixedTooltipWidth = True
        ToolTipTitleItem194.Text = "First Page (Home)"
        ToolTipItem194.LeftIndent = 6
        ToolTipItem194.Text = "Navigate to the first page of the document."
        SuperToolTip194.Items.Add(ToolTipTitleItem194)
        SuperToolTip194.Items.Add(ToolTipItem194)
        SuperToolTip194.MaxWidth = 210
        Me.PrintPreviewBarItem18.SuperTip = SuperToolTip194
        '
        'PrintPreviewBarItem19
        '
        Me.PrintPreviewBarItem19.Caption = "Previous Page"
        Me.PrintPreviewBarItem19.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ShowPrevPage
        Me.PrintPreviewBarItem19.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem19.Enabled = False
        Me.PrintPreviewBarItem19.Id = 187
        Me.PrintPreviewBarItem19.Name = "PrintPreviewBarItem19"
        '
        'SuperToolTip195
        '
        SuperToolTip195.FixedTooltipWidth = True
        ToolTipTitleItem195.Text = "Previous Page (Left Arrow)"
        ToolTipItem195.LeftIndent = 6
        ToolTipItem195.Text = "Navigate to the previous page of the document."
        SuperToolTip195.Items.Add(ToolTipTitleItem195)
        SuperToolTip195.Items.Add(ToolTipItem195)
        SuperToolTip195.MaxWidth = 210
        Me.PrintPreviewBarItem19.SuperTip = SuperToolTip195
        '
        'PrintPreviewBarItem20
        '
        Me.PrintPreviewBarItem20.Caption = "Next  Page "
        Me.PrintPreviewBarItem20.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ShowNextPage
        Me.PrintPreviewBarItem20.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem20.Enabled = False
        Me.PrintPreviewBarItem20.Id = 188
        Me.PrintPreviewBarItem20.Name = "PrintPreviewBarItem20"
        '
        'SuperToolTip196
        '
        SuperToolTip196.FixedTooltipWidth = True
        ToolTipTitleItem196.Text = "Next Page (Right Arrow)"
        ToolTipItem196.LeftIndent = 6
        ToolTipItem196.Text = "Navigate to the next page of the document."
        SuperToolTip196.Items.Add(ToolTipTitleItem196)
        SuperToolTip196.Items.Add(ToolTipItem196)
        SuperToolTip196.MaxWidth = 210
        Me.PrintPreviewBarItem20.SuperTip = SuperToolTip196
        '
        'PrintPreviewBarItem21
        '
        Me.PrintPreviewBarItem21.Caption = "Last  Page "
        Me.PrintPreviewBarItem21.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ShowLastPage
        Me.PrintPreviewBarItem21.ContextSpecifier = Me.XrDesignRibbonController1
        Me.PrintPreviewBarItem21.Enabled = False
        Me.PrintPreviewBarItem21.Id = 189
        Me.PrintPreviewBarItem21.Name = "PrintPreviewBarItem21"
    End Sub

End Class
