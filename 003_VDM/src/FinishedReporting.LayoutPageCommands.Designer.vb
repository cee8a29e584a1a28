Partial Public Class FinishedReporting
	Inherits DevExpress.XtraBars.Ribbon.RibbonForm

	'NOTE: The following procedure is required by the Windows Form Designer
	'It should not be modified using the code editor.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponentPart3()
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
        Dim SuperToolTip197 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem197 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem197 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip198 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem198 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem198 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip199 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem199 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem199 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip200 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem200 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem200 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip201 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem201 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem201 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip202 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem202 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem202 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip203 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem203 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem203 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip204 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem204 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem204 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip205 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem205 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem205 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip206 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem206 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem206 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip207 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem207 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem207 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip208 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem208 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem208 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip209 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem209 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem209 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip210 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem210 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem210 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip211 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem211 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem211 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip212 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem212 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem212 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip213 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem213 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem213 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip214 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem214 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem214 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip215 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem215 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem215 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip216 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem216 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem216 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip217 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem217 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem217 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip218 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem218 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem218 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip219 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem219 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem219 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip220 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem220 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem220 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip221 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem221 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem221 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip222 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem222 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem222 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip223 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem223 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem223 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip224 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem224 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem224 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip225 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem225 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem225 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip226 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem226 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem226 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip227 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem227 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem227 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()

        SuperToolTip191.FixedTooltipWidth = True
        ToolTipTitleItem191.Text = "Align Tops"
        ToolTipItem191.LeftIndent = 6
        ToolTipItem191.Text = "Align the tops of the selected controls."
        SuperToolTip191.Items.Add(ToolTipTitleItem191)
        SuperToolTip191.Items.Add(ToolTipItem191)
        SuperToolTip191.MaxWidth = 210
        CommandBarItem43.SuperTip = SuperToolTip191
        '
        'CommandBarItem44
        '
        CommandBarItem44.Caption = "Align Middles"
        CommandBarItem44.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].AlignHorizontalCenters
        CommandBarItem44.Enabled = False
        CommandBarItem44.Id = 50
        CommandBarItem44.Name = "CommandBarItem44"
        SuperToolTip192.FixedTooltipWidth = True
        ToolTipTitleItem192.Text = "Align Middles"
        ToolTipItem192.LeftIndent = 6
        ToolTipItem192.Text = "Align the centers of the selected controls horizontally."
        SuperToolTip192.Items.Add(ToolTipTitleItem192)
        SuperToolTip192.Items.Add(ToolTipItem192)
        SuperToolTip192.MaxWidth = 210
        CommandBarItem44.SuperTip = SuperToolTip192
        '
        'CommandBarItem45
        '
        CommandBarItem45.Caption = "Align Bottoms"
        CommandBarItem45.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].AlignBottom
        CommandBarItem45.Enabled = False
        CommandBarItem45.Id = 51
        CommandBarItem45.Name = "CommandBarItem45"
        SuperToolTip193.FixedTooltipWidth = True
        ToolTipTitleItem193.Text = "Align Bottoms"
        ToolTipItem193.LeftIndent = 6
        ToolTipItem193.Text = "Align the bottoms of the selected controls."
        SuperToolTip193.Items.Add(ToolTipTitleItem193)
        SuperToolTip193.Items.Add(ToolTipItem193)
        SuperToolTip193.MaxWidth = 210
        CommandBarItem45.SuperTip = SuperToolTip193
        '
        'CommandBarItem46
        '
        CommandBarItem46.Caption = "Make Same Width"
        CommandBarItem46.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SizeToControlWidth
        CommandBarItem46.Enabled = False
        CommandBarItem46.Id = 52
        CommandBarItem46.Name = "CommandBarItem46"
        SuperToolTip194.FixedTooltipWidth = True
        ToolTipTitleItem194.Text = "Make Same Width"
        ToolTipItem194.LeftIndent = 6
        ToolTipItem194.Text = "Make the selected controls have the same width."
        SuperToolTip194.Items.Add(ToolTipTitleItem194)
        SuperToolTip194.Items.Add(ToolTipItem194)
        SuperToolTip194.MaxWidth = 210
        CommandBarItem46.SuperTip = SuperToolTip194
        '
        'CommandBarItem47
        '
        CommandBarItem47.Caption = "Fit Bounds to Grid"
        CommandBarItem47.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SizeToGrid
        CommandBarItem47.Enabled = False
        CommandBarItem47.Id = 53
        CommandBarItem47.Name = "CommandBarItem47"
        SuperToolTip195.FixedTooltipWidth = True
        ToolTipTitleItem195.Text = "Size to Grid"
        ToolTipItem195.LeftIndent = 6
        ToolTipItem195.Text = "Adjust the size of the selected controls according to the grid size."
        SuperToolTip195.Items.Add(ToolTipTitleItem195)
        SuperToolTip195.Items.Add(ToolTipItem195)
        SuperToolTip195.MaxWidth = 210
        CommandBarItem47.SuperTip = SuperToolTip195
        '
        'CommandBarItem48
        '
        CommandBarItem48.Caption = "Make Same Height"
        CommandBarItem48.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SizeToControlHeight
        CommandBarItem48.Enabled = False
        CommandBarItem48.Id = 54
        CommandBarItem48.Name = "CommandBarItem48"
        SuperToolTip196.FixedTooltipWidth = True
        ToolTipTitleItem196.Text = "Make Same Height"
        ToolTipItem196.LeftIndent = 6
        ToolTipItem196.Text = "Make the selected controls have the same height."
        SuperToolTip196.Items.Add(ToolTipTitleItem196)
        SuperToolTip196.Items.Add(ToolTipItem196)
        SuperToolTip196.MaxWidth = 210
        CommandBarItem48.SuperTip = SuperToolTip196
        '
        'CommandBarItem49
        '
        CommandBarItem49.Caption = "Make Same Size"
        CommandBarItem49.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SizeToControl
        CommandBarItem49.Enabled = False
        CommandBarItem49.Id = 55
        CommandBarItem49.Name = "CommandBarItem49"
        SuperToolTip197.FixedTooltipWidth = True
        ToolTipTitleItem197.Text = "Make Same Size"
        ToolTipItem197.LeftIndent = 6
        ToolTipItem197.Text = "Make the selected controls have the same size."
        SuperToolTip197.Items.Add(ToolTipTitleItem197)
        SuperToolTip197.Items.Add(ToolTipItem197)
        SuperToolTip197.MaxWidth = 210
        CommandBarItem49.SuperTip = SuperToolTip197
        '
        'CommandBarItem50
        '
        CommandBarItem50.Caption = "Make Horizontal Spacing Equal"
        CommandBarItem50.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].HorizSpaceMakeEqual
        CommandBarItem50.Enabled = False
        CommandBarItem50.Id = 56
        CommandBarItem50.Name = "CommandBarItem50"
        SuperToolTip198.FixedTooltipWidth = True
        ToolTipTitleItem198.Text = "Make Horizontal Spacing Equal"
        ToolTipItem198.LeftIndent = 6
        ToolTipItem198.Text = "Make the horizontal spacing between the selected controls equal."
        SuperToolTip198.Items.Add(ToolTipTitleItem198)
        SuperToolTip198.Items.Add(ToolTipItem198)
        SuperToolTip198.MaxWidth = 210
        CommandBarItem50.SuperTip = SuperToolTip198
        '
        'CommandBarItem51
        '
        CommandBarItem51.Caption = "Increase Horizontal Spacing"
        CommandBarItem51.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].HorizSpaceIncrease
        CommandBarItem51.Enabled = False
        CommandBarItem51.Id = 57
        CommandBarItem51.Name = "CommandBarItem51"
        SuperToolTip199.FixedTooltipWidth = True
        ToolTipTitleItem199.Text = "Increase Horizontal Spacing"
        ToolTipItem199.LeftIndent = 6
        ToolTipItem199.Text = "Increase the horizontal spacing between the selected controls."
        SuperToolTip199.Items.Add(ToolTipTitleItem199)
        SuperToolTip199.Items.Add(ToolTipItem199)
        SuperToolTip199.MaxWidth = 210
        CommandBarItem51.SuperTip = SuperToolTip199
        '
        'CommandBarItem52
        '
        CommandBarItem52.Caption = "Decrease Horizontal Spacing"
        CommandBarItem52.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].HorizSpaceDecrease
        CommandBarItem52.Enabled = False
        CommandBarItem52.Id = 58
        CommandBarItem52.Name = "CommandBarItem52"
        SuperToolTip200.FixedTooltipWidth = True
        ToolTipTitleItem200.Text = "Decrease Horizontal Spacing"
        ToolTipItem200.LeftIndent = 6
        ToolTipItem200.Text = "Decrease the horizontal spacing between the selected controls."
        SuperToolTip200.Items.Add(ToolTipTitleItem200)
        SuperToolTip200.Items.Add(ToolTipItem200)
        SuperToolTip200.MaxWidth = 210
        CommandBarItem52.SuperTip = SuperToolTip200
        '
        'CommandBarItem53
        '
        CommandBarItem53.Caption = "Remove Horizontal Spacing"
        CommandBarItem53.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].HorizSpaceConcatenate
        CommandBarItem53.Enabled = False
        CommandBarItem53.Id = 59
        CommandBarItem53.Name = "CommandBarItem53"
        SuperToolTip201.FixedTooltipWidth = True
        ToolTipTitleItem201.Text = "Remove Horizontal Spacing"
        ToolTipItem201.LeftIndent = 6
        ToolTipItem201.Text = "Remove the horizontal spacing between the selected controls."
        SuperToolTip201.Items.Add(ToolTipTitleItem201)
        SuperToolTip201.Items.Add(ToolTipItem201)
        SuperToolTip201.MaxWidth = 210
        CommandBarItem53.SuperTip = SuperToolTip201
        '
        'CommandBarItem54
        '
        CommandBarItem54.Caption = "Make Vertical Spacing Equal"
        CommandBarItem54.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].VertSpaceMakeEqual
        CommandBarItem54.Enabled = False
        CommandBarItem54.Id = 60
        CommandBarItem54.Name = "CommandBarItem54"
        SuperToolTip202.FixedTooltipWidth = True
        ToolTipTitleItem202.Text = "Make Vertical Spacing Equal"
        ToolTipItem202.LeftIndent = 6
        ToolTipItem202.Text = "Make the vertical spacing between the selected controls equal."
        SuperToolTip202.Items.Add(ToolTipTitleItem202)
        SuperToolTip202.Items.Add(ToolTipItem202)
        SuperToolTip202.MaxWidth = 210
        CommandBarItem54.SuperTip = SuperToolTip202
        '
        'CommandBarItem55
        '
        CommandBarItem55.Caption = "Increase Vertical Spacing"
        CommandBarItem55.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].VertSpaceIncrease
        CommandBarItem55.Enabled = False
        CommandBarItem55.Id = 61
        CommandBarItem55.Name = "CommandBarItem55"
        SuperToolTip203.FixedTooltipWidth = True
        ToolTipTitleItem203.Text = "Increase Vertical Spacing"
        ToolTipItem203.LeftIndent = 6
        ToolTipItem203.Text = "Increase the vertical spacing between the selected controls."
        SuperToolTip203.Items.Add(ToolTipTitleItem203)
        SuperToolTip203.Items.Add(ToolTipItem203)
        SuperToolTip203.MaxWidth = 210
        CommandBarItem55.SuperTip = SuperToolTip203
        '
        'CommandBarItem56
        '
        CommandBarItem56.Caption = "Decrease Vertical Spacing"
        CommandBarItem56.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].VertSpaceDecrease
        CommandBarItem56.Enabled = False
        CommandBarItem56.Id = 62
        CommandBarItem56.Name = "CommandBarItem56"
        SuperToolTip204.FixedTooltipWidth = True
        ToolTipTitleItem204.Text = "Decrease Vertical Spacing"
        ToolTipItem204.LeftIndent = 6
        ToolTipItem204.Text = "Decrease the vertical spacing between the selected controls."
        SuperToolTip204.Items.Add(ToolTipTitleItem204)
        SuperToolTip204.Items.Add(ToolTipItem204)
        SuperToolTip204.MaxWidth = 210
        CommandBarItem56.SuperTip = SuperToolTip204
        '
        'CommandBarItem57
        '
        CommandBarItem57.Caption = "Remove Vertical Spacing"
        CommandBarItem57.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].VertSpaceConcatenate
        CommandBarItem57.Enabled = False
        CommandBarItem57.Id = 63
        CommandBarItem57.Name = "CommandBarItem57"
        SuperToolTip205.FixedTooltipWidth = True
        ToolTipTitleItem205.Text = "Remove Vertical Spacing"
        ToolTipItem205.LeftIndent = 6
        ToolTipItem205.Text = "Remove the vertical spacing between the selected controls."
        SuperToolTip205.Items.Add(ToolTipTitleItem205)
        SuperToolTip205.Items.Add(ToolTipItem205)
        SuperToolTip205.MaxWidth = 210
        CommandBarItem57.SuperTip = SuperToolTip205
        '
        'CommandBarItem58
        '
        CommandBarItem58.Caption = "Center Horizontally"
        CommandBarItem58.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].CenterHorizontally
        CommandBarItem58.Enabled = False
        CommandBarItem58.Id = 64
        CommandBarItem58.Name = "CommandBarItem58"
        SuperToolTip206.FixedTooltipWidth = True
        ToolTipTitleItem206.Text = "Center Horizontally"
        ToolTipItem206.LeftIndent = 6
        ToolTipItem206.Text = "Horizontally center the selected controls within a band."
        SuperToolTip206.Items.Add(ToolTipTitleItem206)
        SuperToolTip206.Items.Add(ToolTipItem206)
        SuperToolTip206.MaxWidth = 210
        CommandBarItem58.SuperTip = SuperToolTip206
        '
        'CommandBarItem59
        '
        CommandBarItem59.Caption = "Center Vertically"
        CommandBarItem59.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].CenterVertically
        CommandBarItem59.Enabled = False
        CommandBarItem59.Id = 65
        CommandBarItem59.Name = "CommandBarItem59"
        SuperToolTip207.FixedTooltipWidth = True
        ToolTipTitleItem207.Text = "Center Vertically"
        ToolTipItem207.LeftIndent = 6
        ToolTipItem207.Text = "Vertically center the selected controls within a band."
        SuperToolTip207.Items.Add(ToolTipTitleItem207)
        SuperToolTip207.Items.Add(ToolTipItem207)
        SuperToolTip207.MaxWidth = 210
        CommandBarItem59.SuperTip = SuperToolTip207
        '
        'CommandBarItem60
        '
        CommandBarItem60.Caption = "Bring to Front"
        CommandBarItem60.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].BringToFront
        CommandBarItem60.Enabled = False
        CommandBarItem60.Id = 66
        CommandBarItem60.Name = "CommandBarItem60"
        SuperToolTip208.FixedTooltipWidth = True
        ToolTipTitleItem208.Text = "Bring to Front"
        ToolTipItem208.LeftIndent = 6
        ToolTipItem208.Text = "Bring the selected controls to the front."
        SuperToolTip208.Items.Add(ToolTipTitleItem208)
        SuperToolTip208.Items.Add(ToolTipItem208)
        SuperToolTip208.MaxWidth = 210
        CommandBarItem60.SuperTip = SuperToolTip208
        '
        'CommandBarItem61
        '
        CommandBarItem61.Caption = "Send to Back"
        CommandBarItem61.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SendToBack
        CommandBarItem61.Enabled = False
        CommandBarItem61.Id = 67
        CommandBarItem61.Name = "CommandBarItem61"
        SuperToolTip209.FixedTooltipWidth = True
        ToolTipTitleItem209.Text = "Send to Back"
        ToolTipItem209.LeftIndent = 6
        ToolTipItem209.Text = "Move the selected controls to the back."
        SuperToolTip209.Items.Add(ToolTipTitleItem209)
        SuperToolTip209.Items.Add(ToolTipItem209)
        SuperToolTip209.MaxWidth = 210
        CommandBarItem61.SuperTip = SuperToolTip209
        '
        'CommandBarCheckItem1
        '
        CommandBarCheckItem1.Caption = "Snap to Grid"
        CommandBarCheckItem1.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        CommandBarCheckItem1.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SnapToGrid
        CommandBarCheckItem1.Enabled = False
        CommandBarCheckItem1.Id = 68
        CommandBarCheckItem1.Name = "CommandBarCheckItem1"
        SuperToolTip210.FixedTooltipWidth = True
        ToolTipTitleItem210.Text = "Snap to Grid"
        ToolTipItem210.LeftIndent = 6
        ToolTipItem210.Text = "Enable snapping to the snap grid."
        SuperToolTip210.Items.Add(ToolTipTitleItem210)
        SuperToolTip210.Items.Add(ToolTipItem210)
        SuperToolTip210.MaxWidth = 210
        CommandBarCheckItem1.SuperTip = SuperToolTip210
        '
        'CommandBarCheckItem2
        '
        CommandBarCheckItem2.Caption = "Snap Lines"
        CommandBarCheckItem2.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        CommandBarCheckItem2.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].SnapLines
        CommandBarCheckItem2.Enabled = False
        CommandBarCheckItem2.Id = 69
        CommandBarCheckItem2.Name = "CommandBarCheckItem2"
        SuperToolTip211.FixedTooltipWidth = True
        ToolTipTitleItem211.Text = "Snap Lines"
        ToolTipItem211.LeftIndent = 6
        ToolTipItem211.Text = "Enable snapping to snap lines."
        SuperToolTip211.Items.Add(ToolTipTitleItem211)
        SuperToolTip211.Items.Add(ToolTipItem211)
        SuperToolTip211.MaxWidth = 210
        CommandBarCheckItem2.SuperTip = SuperToolTip211
        '
        'CommandBarItem62
        '
        CommandBarItem62.Caption = "Fit Bounds to Container"
        CommandBarItem62.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].FitBoundsToContainer
        CommandBarItem62.Enabled = False
        CommandBarItem62.Id = 70
        CommandBarItem62.Name = "CommandBarItem62"
        SuperToolTip212.FixedTooltipWidth = True
        ToolTipTitleItem212.Text = "Fit Bounds To Container"
        ToolTipItem212.LeftIndent = 6
        ToolTipItem212.Text = "Adjust the control size to occupy all the available container space."
        SuperToolTip212.Items.Add(ToolTipTitleItem212)
        SuperToolTip212.Items.Add(ToolTipItem212)
        SuperToolTip212.MaxWidth = 210
        CommandBarItem62.SuperTip = SuperToolTip212
        '
        'CommandBarItem63
        '
        CommandBarItem63.ActAsDropDown = True
        CommandBarItem63.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandBarItem63.Caption = "Size"
        CommandBarItem63.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].PageSize
        CommandBarItem63.Enabled = False
        CommandBarItem63.Id = 71
        CommandBarItem63.Name = "CommandBarItem63"
        SuperToolTip213.FixedTooltipWidth = True
        ToolTipTitleItem213.Text = "Choose Page Size"
        ToolTipItem213.LeftIndent = 6
        ToolTipItem213.Text = "Choose a commonly used paper size for a report or click More Sizes to define you" &
    "r own size."
        SuperToolTip213.Items.Add(ToolTipTitleItem213)
        SuperToolTip213.Items.Add(ToolTipItem213)
        SuperToolTip213.MaxWidth = 210
        CommandBarItem63.SuperTip = SuperToolTip213
        '
        'CommandBarItem64
        '
        CommandBarItem64.ActAsDropDown = True
        CommandBarItem64.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandBarItem64.Caption = "Orientation"
        CommandBarItem64.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].PageOrientation
        CommandBarItem64.Enabled = False
        CommandBarItem64.Id = 72
        CommandBarItem64.Name = "CommandBarItem64"
        SuperToolTip214.FixedTooltipWidth = True
        ToolTipTitleItem214.Text = "Change Page Orientation"
        ToolTipItem214.LeftIndent = 6
        ToolTipItem214.Text = "Switch between portrait and landscape page layouts."
        SuperToolTip214.Items.Add(ToolTipTitleItem214)
        SuperToolTip214.Items.Add(ToolTipItem214)
        SuperToolTip214.MaxWidth = 210
        CommandBarItem64.SuperTip = SuperToolTip214
        '
        'CommandBarItem65
        '
        CommandBarItem65.ActAsDropDown = True
        CommandBarItem65.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandBarItem65.Caption = "Margins"
        CommandBarItem65.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].MarginsSettings
        CommandBarItem65.Enabled = False
        CommandBarItem65.Id = 73
        CommandBarItem65.Name = "CommandBarItem65"
        SuperToolTip215.FixedTooltipWidth = True
        ToolTipTitleItem215.Text = "Adjust Margins"
        ToolTipItem215.LeftIndent = 6
        ToolTipItem215.Text = "Set margin sizes for a report. Choose from several commonly used formats or click " &
    "More Margins to define your own format."
        SuperToolTip215.Items.Add(ToolTipTitleItem215)
        SuperToolTip215.Items.Add(ToolTipItem215)
        SuperToolTip215.MaxWidth = 210
        CommandBarItem65.SuperTip = SuperToolTip215
        '
        'CommandColorBarItem4
        '
        CommandColorBarItem4.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandColorBarItem4.Caption = "Page Color"
        CommandColorBarItem4.CloseSubMenuOnClickMode = DevExpress.Utils.DefaultBoolean.[False]
        CommandColorBarItem4.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].PageColor
        CommandColorBarItem4.Enabled = False
        CommandColorBarItem4.Id = 74
        CommandColorBarItem4.Name = "CommandColorBarItem4"
        SuperToolTip216.FixedTooltipWidth = True
        ToolTipTitleItem216.Text = "Choose Page Color"
        ToolTipItem216.LeftIndent = 6
        ToolTipItem216.Text = "Select the background color for report pages."
        SuperToolTip216.Items.Add(ToolTipTitleItem216)
        SuperToolTip216.Items.Add(ToolTipItem216)
        SuperToolTip216.MaxWidth = 210
        CommandColorBarItem4.SuperTip = SuperToolTip216
        '
        'CommandBarItem66
        '
        CommandBarItem66.Caption = "Watermark"
        CommandBarItem66.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].WatermarkSettings
        CommandBarItem66.Enabled = False
        CommandBarItem66.Id = 75
        CommandBarItem66.Name = "CommandBarItem66"
        SuperToolTip217.FixedTooltipWidth = True
        ToolTipTitleItem217.Text = "Add Watermark"
        ToolTipItem217.LeftIndent = 6
        ToolTipItem217.Text = "Insert ghost text or image behind the page content to indicate that a report requ" &
    "ires special treatment. Use the View tab to display a watermark at design time " &
    "and use it as a template for a report."
        SuperToolTip217.Items.Add(ToolTipTitleItem217)
        SuperToolTip217.Items.Add(ToolTipItem217)
        SuperToolTip217.MaxWidth = 210
        CommandBarItem66.SuperTip = SuperToolTip217
        '
        'CommandBarItem67
        '
        CommandBarItem67.Caption = "Printing Warnings"
        CommandBarItem67.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ShowPrintingWarnings
        CommandBarItem67.Enabled = False
        CommandBarItem67.Id = 76
        CommandBarItem67.Name = "CommandBarItem67"
        SuperToolTip218.FixedTooltipWidth = True
        ToolTipTitleItem218.Text = "Show Printing Warnings"
        ToolTipItem218.LeftIndent = 6
        ToolTipItem218.Text = "Highlight report controls that overrun the right page margin to warn you about ex" &
    "tra pages when printing the document."
        SuperToolTip218.Items.Add(ToolTipTitleItem218)
        SuperToolTip218.Items.Add(ToolTipItem218)
        SuperToolTip218.MaxWidth = 210
        CommandBarItem67.SuperTip = SuperToolTip218
        '
        'CommandBarItem68
        '
        CommandBarItem68.Caption = "Export Warnings"
        CommandBarItem68.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ShowExportWarnings
        CommandBarItem68.Enabled = False
        CommandBarItem68.Id = 77
        CommandBarItem68.Name = "CommandBarItem68"
        SuperToolTip219.FixedTooltipWidth = True
        ToolTipTitleItem219.Text = "Show Export Warnings"
        ToolTipItem219.LeftIndent = 6
        ToolTipItem219.Text = "Highlight intersecting report controls to warn you about the possibility of corrup" &
    "ting the document layout when exporting the document to specific formats."
        SuperToolTip219.Items.Add(ToolTipTitleItem219)
        SuperToolTip219.Items.Add(ToolTipItem219)
        SuperToolTip219.MaxWidth = 210
        CommandBarItem68.SuperTip = SuperToolTip219
        '
        'CommandBarItem69
        '
        CommandBarItem69.Caption = "Watermark"
        CommandBarItem69.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ShowWatermark
        CommandBarItem69.Enabled = False
        CommandBarItem69.Id = 78
        CommandBarItem69.Name = "CommandBarItem69"
        CommandBarItem69.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        SuperToolTip220.FixedTooltipWidth = True
        ToolTipTitleItem220.Text = "Show Watermark"
        ToolTipItem220.LeftIndent = 6
        ToolTipItem220.Text = "Display the document's watermark on the design surface for the better design exper" &
    "ience. Specify watermark settings in the Page tab."
        SuperToolTip220.Items.Add(ToolTipTitleItem220)
        SuperToolTip220.Items.Add(ToolTipItem220)
        SuperToolTip220.MaxWidth = 210
        CommandBarItem69.SuperTip = SuperToolTip220
        '
        'CommandBarItem70
        '
        CommandBarItem70.Caption = "Grid Lines"
        CommandBarItem70.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ShowGridLines
        CommandBarItem70.Enabled = False
        CommandBarItem70.Id = 79
        CommandBarItem70.Name = "CommandBarItem70"
        CommandBarItem70.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithText
        SuperToolTip221.FixedTooltipWidth = True
        ToolTipTitleItem221.Text = "Show Grid Lines"
        ToolTipItem221.LeftIndent = 6
        ToolTipItem221.Text = "Show gridlines on the report surface for perfect control placement."
        SuperToolTip221.Items.Add(ToolTipTitleItem221)
        SuperToolTip221.Items.Add(ToolTipItem221)
        SuperToolTip221.MaxWidth = 210
        CommandBarItem70.SuperTip = SuperToolTip221
        '
        'CommandBarItem71
        '
        CommandBarItem71.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        CommandBarItem71.Caption = "Zoom"
        CommandBarItem71.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].Zoom
        CommandBarItem71.Enabled = False
        CommandBarItem71.Id = 80
        CommandBarItem71.Name = "CommandBarItem71"
        SuperToolTip222.FixedTooltipWidth = True
        ToolTipTitleItem222.Text = "Zoom"
        ToolTipItem222.LeftIndent = 6
        ToolTipItem222.Text = "Change the zoom level of the document designer."
        SuperToolTip222.Items.Add(ToolTipTitleItem222)
        SuperToolTip222.Items.Add(ToolTipItem222)
        SuperToolTip222.MaxWidth = 210
        CommandBarItem71.SuperTip = SuperToolTip222
        '
        'CommandBarItem72
        '
        CommandBarItem72.Caption = "Zoom In"
        CommandBarItem72.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ZoomIn
        CommandBarItem72.Enabled = False
        CommandBarItem72.Id = 81
        CommandBarItem72.ItemShortcut = New DevExpress.XtraBars.BarShortcut(CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Add), System.Windows.Forms.Keys))
        CommandBarItem72.Name = "CommandBarItem72"
        SuperToolTip223.FixedTooltipWidth = True
        ToolTipTitleItem223.Text = "Zoom In (Ctrl+Add)"
        ToolTipItem223.LeftIndent = 6
        ToolTipItem223.Text = "Zoom in to get a close-up view of the report."
        SuperToolTip223.Items.Add(ToolTipTitleItem223)
        SuperToolTip223.Items.Add(ToolTipItem223)
        SuperToolTip223.MaxWidth = 210
        CommandBarItem72.SuperTip = SuperToolTip223
        '
        'CommandBarItem73
        '
        CommandBarItem73.Caption = "Zoom Out"
        CommandBarItem73.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ZoomOut
        CommandBarItem73.Enabled = False
        CommandBarItem73.Id = 82
        CommandBarItem73.ItemShortcut = New DevExpress.XtraBars.BarShortcut(CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Subtract), System.Windows.Forms.Keys))
        CommandBarItem73.Name = "CommandBarItem73"
        SuperToolTip224.FixedTooltipWidth = True
        ToolTipTitleItem224.Text = "Zoom Out (Ctrl+Subtract)"
        ToolTipItem224.LeftIndent = 6
        ToolTipItem224.Text = "Zoom out to see more of the report at a reduced size."
        SuperToolTip224.Items.Add(ToolTipTitleItem224)
        SuperToolTip224.Items.Add(ToolTipItem224)
        SuperToolTip224.MaxWidth = 210
        CommandBarItem73.SuperTip = SuperToolTip224
        '
        'CommandBarItem74
        '
        CommandBarItem74.Caption = "Validate"
        CommandBarItem74.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ValidateScripts
        CommandBarItem74.Enabled = False
        CommandBarItem74.Id = 83
        CommandBarItem74.Name = "CommandBarItem74"
        SuperToolTip225.FixedTooltipWidth = True
        ToolTipTitleItem225.Text = "Validate Scripts"
        ToolTipItem225.LeftIndent = 6
        ToolTipItem225.Text = "Check whether report scripts contain errors. If errors are found, they are listed " &
    "in the Scripts Errors panel."
        SuperToolTip225.Items.Add(ToolTipTitleItem225)
        SuperToolTip225.Items.Add(ToolTipItem225)
        SuperToolTip225.MaxWidth = 210
        CommandBarItem74.SuperTip = SuperToolTip225
        '
        'CommandGalleryBarItem1
        '
        CommandGalleryBarItem1.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].AlignSectionsToGrid
        CommandGalleryBarItem1.Enabled = False
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Disabled.Options.UseTextOptions = True
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Disabled.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Disabled.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Hovered.Options.UseTextOptions = True
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Hovered.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Hovered.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Normal.Options.UseTextOptions = True
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Normal.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Normal.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Pressed.Options.UseTextOptions = True
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Pressed.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        CommandGalleryBarItem1.Gallery.Appearance.ItemCaptionAppearance.Pressed.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        CommandGalleryBarItem1.Gallery.ColumnCount = 7
        CommandGalleryBarItem1.Gallery.ImageSize = New System.Drawing.Size(64, 24)
        CommandGalleryBarItem1.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleCheck
        CommandGalleryBarItem1.Gallery.ShowItemText = True
        CommandGalleryBarItem1.Id = 84
        CommandGalleryBarItem1.Name = "CommandGalleryBarItem1"
        '
        'CommandGalleryBarItem2
        '
        CommandGalleryBarItem2.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ConvertToPivotGrid
        CommandGalleryBarItem2.Enabled = False
        CommandGalleryBarItem2.Gallery.ColumnCount = 8
        CommandGalleryBarItem2.Gallery.ImageSize = New System.Drawing.Size(86, 27)
        CommandGalleryBarItem2.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        CommandGalleryBarItem2.Gallery.ShowItemText = True
        CommandGalleryBarItem2.Id = 85
        CommandGalleryBarItem2.Name = "CommandGalleryBarItem2"
        '
        'CommandGalleryBarItem3
        '
        CommandGalleryBarItem3.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].TablePredefinedFormats
        CommandGalleryBarItem3.Enabled = False
        CommandGalleryBarItem3.Gallery.ColumnCount = 7
        CommandGalleryBarItem3.Gallery.ImageSize = New System.Drawing.Size(64, 37)
        CommandGalleryBarItem3.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        CommandGalleryBarItem3.Id = 86
        CommandGalleryBarItem3.Name = "CommandGalleryBarItem3"
        '
        'CommandGalleryBarItem4
        '
        CommandGalleryBarItem4.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].CellChangeMergeState
        CommandGalleryBarItem4.Enabled = False
        CommandGalleryBarItem4.Gallery.ColumnCount = 4
        CommandGalleryBarItem4.Gallery.ImageSize = New System.Drawing.Size(41, 39)
        CommandGalleryBarItem4.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        CommandGalleryBarItem4.Id = 87
        CommandGalleryBarItem4.Name = "CommandGalleryBarItem4"
        '
        'CommandGalleryBarItem5
        '
        CommandGalleryBarItem5.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].FieldListSorting
        CommandGalleryBarItem5.Enabled = False
        CommandGalleryBarItem5.Gallery.ColumnCount = 7
        CommandGalleryBarItem5.Gallery.ImageSize = New System.Drawing.Size(41, 39)
        CommandGalleryBarItem5.Gallery.ItemCheckMode = DevExpress.XtraBars.Ribbon.Gallery.ItemCheckMode.SingleRadio
        CommandGalleryBarItem5.Id = 88
        CommandGalleryBarItem5.Name = "CommandGalleryBarItem5"
        '
        'CommandGalleryBarItem6
        '
        CommandGalleryBarItem6.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].ConvertToChart
        CommandGalleryBarItem6.Enabled = False
        CommandGalleryBarItem6.Gallery.ColumnCount = 23
        CommandGalleryBarItem6.Gallery.DistanceBetweenItems = 8
        CommandGalleryBarItem6.Gallery.ImageSize = New System.Drawing.Size(32, 32)
        CommandGalleryBarItem6.Gallery.ScaleImages = DevExpress.Utils.DefaultBoolean.[True]
        CommandGalleryBarItem6.Id = 89
        CommandGalleryBarItem6.Name = "CommandGalleryBarItem6"
        '
        'CommandBarEditItem1
        '
        CommandBarEditItem1.Caption = "Width: "
        CommandBarEditItem1.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].CellWidth
        CommandBarEditItem1.Edit = RepositoryItemSpinEdit1
        CommandBarEditItem1.EditWidth = 50
        CommandBarEditItem1.Enabled = False
        CommandBarEditItem1.Id = 90
        CommandBarEditItem1.Name = "CommandBarEditItem1"
        SuperToolTip226.FixedTooltipWidth = True
        ToolTipTitleItem226.Text = "Cell Width"
        ToolTipItem226.LeftIndent = 6
        ToolTipItem226.Text = "Set the cell width."
        SuperToolTip226.Items.Add(ToolTipTitleItem226)
        SuperToolTip226.Items.Add(ToolTipItem226)
        SuperToolTip226.MaxWidth = 210
        CommandBarEditItem1.SuperTip = SuperToolTip226
        '
        'RepositoryItemSpinEdit1
        '
        RepositoryItemSpinEdit1.AutoHeight = False
        RepositoryItemSpinEdit1.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        RepositoryItemSpinEdit1.MaxValue = New Decimal(New Integer() {-1, -1, -1, 0})
        RepositoryItemSpinEdit1.Name = "RepositoryItemSpinEdit1"
        '
        'CommandBarEditItem2
        '
        CommandBarEditItem2.Caption = "Height: "
        CommandBarEditItem2.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].CellHeight
        CommandBarEditItem2.Edit = RepositoryItemSpinEdit2
        CommandBarEditItem2.EditWidth = 50
        CommandBarEditItem2.Enabled = False
        CommandBarEditItem2.Id = 91
        CommandBarEditItem2.Name = "CommandBarEditItem2"
        SuperToolTip227.FixedTooltipWidth = True
        ToolTipTitleItem227.Text = "Cell Height"
        ToolTipItem227.LeftIndent = 6
        ToolTipItem227.Text = "Set the cell height."
        SuperToolTip227.Items.Add(ToolTipTitleItem227)
        SuperToolTip227.Items.Add(ToolTipItem227)
        SuperToolTip227.MaxWidth = 210
        CommandBarEditItem2.SuperTip = SuperToolTip227
        '
        'RepositoryItemSpinEdit2
        '
        RepositoryItemSpinEdit2.AutoHeight = False
        RepositoryItemSpinEdit2.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        RepositoryItemSpinEdit2.MaxValue = New Decimal(New Integer() {-1, -1, -1, 0})
        RepositoryItemSpinEdit2.Name = "RepositoryItemSpinEdit2"
        '
        'CommandBarEditItem3
        '
        CommandBarEditItem3.Caption = "Horizontal Spacing: "
        CommandBarEditItem3.Command = DevExpress.XtraReports.UserDesigner.[ReportCommand].HorizontalSpacing
        CommandBarEditItem3.Edit = RepositoryItemSpinEdit3
        CommandBarEditItem3.EditWidth = 50
        CommandBarEditItem3.Enabled = False

    End Sub

End Class
