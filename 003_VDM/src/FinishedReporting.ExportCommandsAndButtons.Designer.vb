Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost, IFinishedReportDesignerAsyncContextHost

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart6()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FinishedReporting))
        Dim SuperToolTip123 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem123 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem123 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip124 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem124 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem124 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip125 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem125 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem125 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip126 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem126 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem126 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip127 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem127 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem127 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip128 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem128 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem128 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip129 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem129 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem129 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip130 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem130 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem130 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip131 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem131 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem131 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip132 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem132 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem132 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip133 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem133 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem133 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip134 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem134 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem134 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip135 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem135 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem135 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip136 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem136 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem136 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip137 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem137 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem137 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip138 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem138 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem138 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip139 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem139 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem139 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip140 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem140 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem140 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip141 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem141 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem141 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip142 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem142 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem142 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip143 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem143 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem143 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip144 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem144 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem144 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip145 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem145 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem145 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip146 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem146 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem146 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip147 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem147 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem147 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip148 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem148 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem148 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip149 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem149 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem149 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip150 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem150 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem150 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip151 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem151 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem151 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip152 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem152 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem152 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip153 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem153 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem153 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip154 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem154 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem154 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip155 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem155 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem155 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip156 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem156 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem156 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        Dim SuperToolTip157 As DevExpress.Utils.SuperToolTip = New DevExpress.Utils.SuperToolTip()
        Dim ToolTipTitleItem157 As DevExpress.Utils.ToolTipTitleItem = New DevExpress.Utils.ToolTipTitleItem()
        Dim ToolTipItem157 As DevExpress.Utils.ToolTipItem = New DevExpress.Utils.ToolTipItem()
        SuperToolTip123.FixedTooltipWidth = True
        ToolTipTitleItem123.Text = "Last Page (End)"
        ToolTipItem123.LeftIndent = 6
        ToolTipItem123.Text = "Navigate to the last page of the document."
        SuperToolTip123.Items.Add(ToolTipTitleItem123)
        SuperToolTip123.Items.Add(ToolTipItem123)
        SuperToolTip123.MaxWidth = 210
        PrintPreviewBarItem21.SuperTip = SuperToolTip123
        PrintPreviewBarItem22.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem22.Caption = "Many Pages"
        PrintPreviewBarItem22.Command = DevExpress.XtraPrinting.PrintingSystemCommand.MultiplePages
        PrintPreviewBarItem22.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem22.Enabled = False
        PrintPreviewBarItem22.Id = 190
        PrintPreviewBarItem22.Name = "PrintPreviewBarItem22"
        SuperToolTip124.FixedTooltipWidth = True
        ToolTipTitleItem124.Text = "View Many Pages"
        ToolTipItem124.LeftIndent = 6
        ToolTipItem124.Text = "Choose the page layout to arrange the document pages in preview."
        SuperToolTip124.Items.Add(ToolTipTitleItem124)
        SuperToolTip124.Items.Add(ToolTipItem124)
        SuperToolTip124.MaxWidth = 210
        PrintPreviewBarItem22.SuperTip = SuperToolTip124
        PrintPreviewBarItem23.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem23.Caption = "Page Color"
        PrintPreviewBarItem23.Command = DevExpress.XtraPrinting.PrintingSystemCommand.FillBackground
        PrintPreviewBarItem23.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem23.Enabled = False
        PrintPreviewBarItem23.Id = 191
        PrintPreviewBarItem23.Name = "PrintPreviewBarItem23"
        SuperToolTip125.FixedTooltipWidth = True
        ToolTipTitleItem125.Text = "Background Color"
        ToolTipItem125.LeftIndent = 6
        ToolTipItem125.Text = "Choose a color for the background of the document pages."
        SuperToolTip125.Items.Add(ToolTipTitleItem125)
        SuperToolTip125.Items.Add(ToolTipItem125)
        SuperToolTip125.MaxWidth = 210
        PrintPreviewBarItem23.SuperTip = SuperToolTip125
        PrintPreviewBarItem24.Caption = "Watermark"
        PrintPreviewBarItem24.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Watermark
        PrintPreviewBarItem24.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem24.Enabled = False
        PrintPreviewBarItem24.Id = 192
        PrintPreviewBarItem24.Name = "PrintPreviewBarItem24"
        SuperToolTip126.FixedTooltipWidth = True
        ToolTipTitleItem126.Text = "Watermark"
        ToolTipItem126.LeftIndent = 6
        ToolTipItem126.Text = "Insert ghosted text or image behind the content of a page." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "This is often used t" &
            "o indicate that a document is to be treated specially."
        SuperToolTip126.Items.Add(ToolTipTitleItem126)
        SuperToolTip126.Items.Add(ToolTipItem126)
        SuperToolTip126.MaxWidth = 210
        PrintPreviewBarItem24.SuperTip = SuperToolTip126
        PrintPreviewBarItem25.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem25.Caption = "Export To"
        PrintPreviewBarItem25.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportFile
        PrintPreviewBarItem25.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem25.Enabled = False
        PrintPreviewBarItem25.Id = 193
        PrintPreviewBarItem25.Name = "PrintPreviewBarItem25"
        SuperToolTip127.FixedTooltipWidth = True
        ToolTipTitleItem127.Text = "Export To.."
        ToolTipItem127.LeftIndent = 6
        ToolTipItem127.Text = "Export the current document in one of the available formats, and save it to the " &
            "file on a disk."
        SuperToolTip127.Items.Add(ToolTipTitleItem127)
        SuperToolTip127.Items.Add(ToolTipItem127)
        SuperToolTip127.MaxWidth = 210
        PrintPreviewBarItem25.SuperTip = SuperToolTip127
        PrintPreviewBarItem26.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem26.Caption = "E-Mail As"
        PrintPreviewBarItem26.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendFile
        PrintPreviewBarItem26.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem26.Enabled = False
        PrintPreviewBarItem26.Id = 194
        PrintPreviewBarItem26.Name = "PrintPreviewBarItem26"
        SuperToolTip128.FixedTooltipWidth = True
        ToolTipTitleItem128.Text = "E-Mail As.."
        ToolTipItem128.LeftIndent = 6
        ToolTipItem128.Text = "Export the current document in one of the available formats, and attach it to the" &
            " e-mail."
        SuperToolTip128.Items.Add(ToolTipTitleItem128)
        SuperToolTip128.Items.Add(ToolTipItem128)
        SuperToolTip128.MaxWidth = 210
        PrintPreviewBarItem26.SuperTip = SuperToolTip128
        PrintPreviewBarItem27.Caption = "Close"
        PrintPreviewBarItem27.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ClosePreview
        PrintPreviewBarItem27.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem27.Enabled = False
        PrintPreviewBarItem27.Id = 195
        PrintPreviewBarItem27.Name = "PrintPreviewBarItem27"
        SuperToolTip129.FixedTooltipWidth = True
        ToolTipTitleItem129.Text = "Close Print Preview"
        ToolTipItem129.LeftIndent = 6
        ToolTipItem129.Text = "Close Print Preview of the document."
        SuperToolTip129.Items.Add(ToolTipTitleItem129)
        SuperToolTip129.Items.Add(ToolTipItem129)
        SuperToolTip129.MaxWidth = 210
        PrintPreviewBarItem27.SuperTip = SuperToolTip129
        PrintPreviewBarItem28.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem28.Caption = "Orientation"
        PrintPreviewBarItem28.Command = DevExpress.XtraPrinting.PrintingSystemCommand.PageOrientation
        PrintPreviewBarItem28.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem28.Enabled = False
        PrintPreviewBarItem28.Id = 196
        PrintPreviewBarItem28.Name = "PrintPreviewBarItem28"
        SuperToolTip130.FixedTooltipWidth = True
        ToolTipTitleItem130.Text = "Page Orientation"
        ToolTipItem130.LeftIndent = 6
        ToolTipItem130.Text = "Switch the pages between portrait and landscape layouts."
        SuperToolTip130.Items.Add(ToolTipTitleItem130)
        SuperToolTip130.Items.Add(ToolTipItem130)
        SuperToolTip130.MaxWidth = 210
        PrintPreviewBarItem28.SuperTip = SuperToolTip130
        PrintPreviewBarItem29.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem29.Caption = "Size"
        PrintPreviewBarItem29.Command = DevExpress.XtraPrinting.PrintingSystemCommand.PaperSize
        PrintPreviewBarItem29.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem29.Enabled = False
        PrintPreviewBarItem29.Id = 197
        PrintPreviewBarItem29.Name = "PrintPreviewBarItem29"
        SuperToolTip131.FixedTooltipWidth = True
        ToolTipTitleItem131.Text = "Page Size"
        ToolTipItem131.LeftIndent = 6
        ToolTipItem131.Text = "Choose the paper size of the document."
        SuperToolTip131.Items.Add(ToolTipTitleItem131)
        SuperToolTip131.Items.Add(ToolTipItem131)
        SuperToolTip131.MaxWidth = 210
        PrintPreviewBarItem29.SuperTip = SuperToolTip131
        PrintPreviewBarItem30.ButtonStyle = DevExpress.XtraBars.BarButtonStyle.DropDown
        PrintPreviewBarItem30.Caption = "Margins"
        PrintPreviewBarItem30.Command = DevExpress.XtraPrinting.PrintingSystemCommand.PageMargins
        PrintPreviewBarItem30.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem30.Enabled = False
        PrintPreviewBarItem30.Id = 198
        PrintPreviewBarItem30.Name = "PrintPreviewBarItem30"
        SuperToolTip132.FixedTooltipWidth = True
        ToolTipTitleItem132.Text = "Page Margins"
        ToolTipItem132.LeftIndent = 6
        ToolTipItem132.Text = "Select the margin sizes for the entire document." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "To apply s" &
            "pecific margin sizes to the document, click Custom Margins."
        SuperToolTip132.Items.Add(ToolTipTitleItem132)
        SuperToolTip132.Items.Add(ToolTipItem132)
        SuperToolTip132.MaxWidth = 210
        PrintPreviewBarItem30.SuperTip = SuperToolTip132
        PrintPreviewBarItem31.Caption = "PDF File"
        PrintPreviewBarItem31.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendPdf
        PrintPreviewBarItem31.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem31.Enabled = False
        PrintPreviewBarItem31.Id = 199
        PrintPreviewBarItem31.Name = "PrintPreviewBarItem31"
        SuperToolTip133.FixedTooltipWidth = True
        ToolTipTitleItem133.Text = "E-Mail As PDF"
        ToolTipItem133.LeftIndent = 6
        ToolTipItem133.Text = "Export the document to PDF and attach it to the e-mail."
        SuperToolTip133.Items.Add(ToolTipTitleItem133)
        SuperToolTip133.Items.Add(ToolTipItem133)
        SuperToolTip133.MaxWidth = 210
        PrintPreviewBarItem31.SuperTip = SuperToolTip133
        PrintPreviewBarItem32.Caption = "Text File"
        PrintPreviewBarItem32.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendTxt
        PrintPreviewBarItem32.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem32.Enabled = False
        PrintPreviewBarItem32.Id = 200
        PrintPreviewBarItem32.Name = "PrintPreviewBarItem32"
        SuperToolTip134.FixedTooltipWidth = True
        ToolTipTitleItem134.Text = "E-Mail As Text"
        ToolTipItem134.LeftIndent = 6
        ToolTipItem134.Text = "Export the document to Text and attach it to the e-mail."
        SuperToolTip134.Items.Add(ToolTipTitleItem134)
        SuperToolTip134.Items.Add(ToolTipItem134)
        SuperToolTip134.MaxWidth = 210
        PrintPreviewBarItem32.SuperTip = SuperToolTip134
        PrintPreviewBarItem33.Caption = "CSV File"
        PrintPreviewBarItem33.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendCsv
        PrintPreviewBarItem33.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem33.Enabled = False
        PrintPreviewBarItem33.Id = 201
        PrintPreviewBarItem33.Name = "PrintPreviewBarItem33"
        SuperToolTip135.FixedTooltipWidth = True
        ToolTipTitleItem135.Text = "E-Mail As CSV"
        ToolTipItem135.LeftIndent = 6
        ToolTipItem135.Text = "Export the document to CSV and attach it to the e-mail."
        SuperToolTip135.Items.Add(ToolTipTitleItem135)
        SuperToolTip135.Items.Add(ToolTipItem135)
        SuperToolTip135.MaxWidth = 210
        PrintPreviewBarItem33.SuperTip = SuperToolTip135
        PrintPreviewBarItem34.Caption = "MHT File"
        PrintPreviewBarItem34.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendMht
        PrintPreviewBarItem34.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem34.Enabled = False
        PrintPreviewBarItem34.Id = 202
        PrintPreviewBarItem34.Name = "PrintPreviewBarItem34"
        SuperToolTip136.FixedTooltipWidth = True
        ToolTipTitleItem136.Text = "E-Mail As MHT"
        ToolTipItem136.LeftIndent = 6
        ToolTipItem136.Text = "Export the document to MHT and attach it to the e-mail."
        SuperToolTip136.Items.Add(ToolTipTitleItem136)
        SuperToolTip136.Items.Add(ToolTipItem136)
        SuperToolTip136.MaxWidth = 210
        PrintPreviewBarItem34.SuperTip = SuperToolTip136
        PrintPreviewBarItem35.Caption = "XLS File"
        PrintPreviewBarItem35.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendXls
        PrintPreviewBarItem35.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem35.Enabled = False
        PrintPreviewBarItem35.Id = 203
        PrintPreviewBarItem35.Name = "PrintPreviewBarItem35"
        SuperToolTip137.FixedTooltipWidth = True
        ToolTipTitleItem137.Text = "E-Mail As XLS"
        ToolTipItem137.LeftIndent = 6
        ToolTipItem137.Text = "Export the document to XLS and attach it to the e-mail."
        SuperToolTip137.Items.Add(ToolTipTitleItem137)
        SuperToolTip137.Items.Add(ToolTipItem137)
        SuperToolTip137.MaxWidth = 210
        PrintPreviewBarItem35.SuperTip = SuperToolTip137
        PrintPreviewBarItem36.Caption = "XLSX File"
        PrintPreviewBarItem36.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendXlsx
        PrintPreviewBarItem36.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem36.Enabled = False
        PrintPreviewBarItem36.Id = 204
        PrintPreviewBarItem36.Name = "PrintPreviewBarItem36"
        SuperToolTip138.FixedTooltipWidth = True
        ToolTipTitleItem138.Text = "E-Mail As XLSX"
        ToolTipItem138.LeftIndent = 6
        ToolTipItem138.Text = "Export the document to XLSX and attach it to the e-mail."
        SuperToolTip138.Items.Add(ToolTipTitleItem138)
        SuperToolTip138.Items.Add(ToolTipItem138)
        SuperToolTip138.MaxWidth = 210
        PrintPreviewBarItem36.SuperTip = SuperToolTip138
        PrintPreviewBarItem37.Caption = "RTF File"
        PrintPreviewBarItem37.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendRtf
        PrintPreviewBarItem37.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem37.Enabled = False
        PrintPreviewBarItem37.Id = 205
        PrintPreviewBarItem37.Name = "PrintPreviewBarItem37"
        SuperToolTip139.FixedTooltipWidth = True
        ToolTipTitleItem139.Text = "E-Mail As RTF"
        ToolTipItem139.LeftIndent = 6
        ToolTipItem139.Text = "Export the document to RTF and attach it to the e-mail."
        SuperToolTip139.Items.Add(ToolTipTitleItem139)
        SuperToolTip139.Items.Add(ToolTipItem139)
        SuperToolTip139.MaxWidth = 210
        PrintPreviewBarItem37.SuperTip = SuperToolTip139
        PrintPreviewBarItem38.Caption = "DOCX File"
        PrintPreviewBarItem38.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendDocx
        PrintPreviewBarItem38.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem38.Enabled = False
        PrintPreviewBarItem38.Id = 206
        PrintPreviewBarItem38.Name = "PrintPreviewBarItem38"
        SuperToolTip140.FixedTooltipWidth = True
        ToolTipTitleItem140.Text = "E-Mail As DOCX"
        ToolTipItem140.LeftIndent = 6
        ToolTipItem140.Text = "Export the document to DOCX and attach it to the e-mail."
        SuperToolTip140.Items.Add(ToolTipTitleItem140)
        SuperToolTip140.Items.Add(ToolTipItem140)
        SuperToolTip140.MaxWidth = 210
        PrintPreviewBarItem38.SuperTip = SuperToolTip140
        PrintPreviewBarItem39.Caption = "Image File"
        PrintPreviewBarItem39.Command = DevExpress.XtraPrinting.PrintingSystemCommand.SendGraphic
        PrintPreviewBarItem39.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem39.Enabled = False
        PrintPreviewBarItem39.Id = 207
        PrintPreviewBarItem39.Name = "PrintPreviewBarItem39"
        SuperToolTip141.FixedTooltipWidth = True
        ToolTipTitleItem141.Text = "E-Mail As Image"
        ToolTipItem141.LeftIndent = 6
        ToolTipItem141.Text = "Export the document to Image and attach it to the e-mail."
        SuperToolTip141.Items.Add(ToolTipTitleItem141)
        SuperToolTip141.Items.Add(ToolTipItem141)
        SuperToolTip141.MaxWidth = 210
        PrintPreviewBarItem39.SuperTip = SuperToolTip141
        PrintPreviewBarItem40.Caption = "PDF File"
        PrintPreviewBarItem40.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportPdf
        PrintPreviewBarItem40.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem40.Enabled = False
        PrintPreviewBarItem40.Id = 208
        PrintPreviewBarItem40.Name = "PrintPreviewBarItem40"
        SuperToolTip142.FixedTooltipWidth = True
        ToolTipTitleItem142.Text = "Export to PDF"
        ToolTipItem142.LeftIndent = 6
        ToolTipItem142.Text = "Export the document to PDF and save it to the file on a disk."
        SuperToolTip142.Items.Add(ToolTipTitleItem142)
        SuperToolTip142.Items.Add(ToolTipItem142)
        SuperToolTip142.MaxWidth = 210
        PrintPreviewBarItem40.SuperTip = SuperToolTip142
        PrintPreviewBarItem41.Caption = "HTML File"
        PrintPreviewBarItem41.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportHtm
        PrintPreviewBarItem41.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem41.Enabled = False
        PrintPreviewBarItem41.Id = 209
        PrintPreviewBarItem41.Name = "PrintPreviewBarItem41"
        SuperToolTip143.FixedTooltipWidth = True
        ToolTipTitleItem143.Text = "Export to HTML"
        ToolTipItem143.LeftIndent = 6
        ToolTipItem143.Text = "Export the document to HTML and save it to the file on a disk."
        SuperToolTip143.Items.Add(ToolTipTitleItem143)
        SuperToolTip143.Items.Add(ToolTipItem143)
        SuperToolTip143.MaxWidth = 210
        PrintPreviewBarItem41.SuperTip = SuperToolTip143
        PrintPreviewBarItem42.Caption = "Text File"
        PrintPreviewBarItem42.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportTxt
        PrintPreviewBarItem42.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem42.Enabled = False
        PrintPreviewBarItem42.Id = 210
        PrintPreviewBarItem42.Name = "PrintPreviewBarItem42"
        SuperToolTip144.FixedTooltipWidth = True
        ToolTipTitleItem144.Text = "Export to Text"
        ToolTipItem144.LeftIndent = 6
        ToolTipItem144.Text = "Export the document to Text and save it to the file on a disk."
        SuperToolTip144.Items.Add(ToolTipTitleItem144)
        SuperToolTip144.Items.Add(ToolTipItem144)
        SuperToolTip144.MaxWidth = 210
        PrintPreviewBarItem42.SuperTip = SuperToolTip144
        PrintPreviewBarItem43.Caption = "CSV File"
        PrintPreviewBarItem43.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportCsv
        PrintPreviewBarItem43.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem43.Enabled = False
        PrintPreviewBarItem43.Id = 211
        PrintPreviewBarItem43.Name = "PrintPreviewBarItem43"
        SuperToolTip145.FixedTooltipWidth = True
        ToolTipTitleItem145.Text = "Export to CSV"
        ToolTipItem145.LeftIndent = 6
        ToolTipItem145.Text = "Export the document to CSV and save it to the file on a disk."
        SuperToolTip145.Items.Add(ToolTipTitleItem145)
        SuperToolTip145.Items.Add(ToolTipItem145)
        SuperToolTip145.MaxWidth = 210
        PrintPreviewBarItem43.SuperTip = SuperToolTip145
        PrintPreviewBarItem44.Caption = "MHT File"
        PrintPreviewBarItem44.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportMht
        PrintPreviewBarItem44.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem44.Enabled = False
        PrintPreviewBarItem44.Id = 212
        PrintPreviewBarItem44.Name = "PrintPreviewBarItem44"
        SuperToolTip146.FixedTooltipWidth = True
        ToolTipTitleItem146.Text = "Export to MHT"
        ToolTipItem146.LeftIndent = 6
        ToolTipItem146.Text = "Export the document to MHT and save it to the file on a disk."
        SuperToolTip146.Items.Add(ToolTipTitleItem146)
        SuperToolTip146.Items.Add(ToolTipItem146)
        SuperToolTip146.MaxWidth = 210
        PrintPreviewBarItem44.SuperTip = SuperToolTip146
        PrintPreviewBarItem45.Caption = "XLS File"
        PrintPreviewBarItem45.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportXls
        PrintPreviewBarItem45.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem45.Enabled = False
        PrintPreviewBarItem45.Id = 213
        PrintPreviewBarItem45.Name = "PrintPreviewBarItem45"
        SuperToolTip147.FixedTooltipWidth = True
        ToolTipTitleItem147.Text = "Export to XLS"
        ToolTipItem147.LeftIndent = 6
        ToolTipItem147.Text = "Export the document to XLS and save it to the file on a disk."
        SuperToolTip147.Items.Add(ToolTipTitleItem147)
        SuperToolTip147.Items.Add(ToolTipItem147)
        SuperToolTip147.MaxWidth = 210
        PrintPreviewBarItem45.SuperTip = SuperToolTip147
        PrintPreviewBarItem46.Caption = "XLSX File"
        PrintPreviewBarItem46.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportXlsx
        PrintPreviewBarItem46.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem46.Enabled = False
        PrintPreviewBarItem46.Id = 214
        PrintPreviewBarItem46.Name = "PrintPreviewBarItem46"
        SuperToolTip148.FixedTooltipWidth = True
        ToolTipTitleItem148.Text = "Export to XLSX"
        ToolTipItem148.LeftIndent = 6
        ToolTipItem148.Text = "Export the document to XLSX and save it to the file on a disk."
        SuperToolTip148.Items.Add(ToolTipTitleItem148)
        SuperToolTip148.Items.Add(ToolTipItem148)
        SuperToolTip148.MaxWidth = 210
        PrintPreviewBarItem46.SuperTip = SuperToolTip148
        PrintPreviewBarItem47.Caption = "RTF File"
        PrintPreviewBarItem47.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportRtf
        PrintPreviewBarItem47.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem47.Enabled = False
        PrintPreviewBarItem47.Id = 215
        PrintPreviewBarItem47.Name = "PrintPreviewBarItem47"
        SuperToolTip149.FixedTooltipWidth = True
        ToolTipTitleItem149.Text = "Export to RTF"
        ToolTipItem149.LeftIndent = 6
        ToolTipItem149.Text = "Export the document to RTF and save it to the file on a disk."
        SuperToolTip149.Items.Add(ToolTipTitleItem149)
        SuperToolTip149.Items.Add(ToolTipItem149)
        SuperToolTip149.MaxWidth = 210
        PrintPreviewBarItem47.SuperTip = SuperToolTip149
        PrintPreviewBarItem48.Caption = "DOCX File"
        PrintPreviewBarItem48.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportDocx
        PrintPreviewBarItem48.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem48.Enabled = False
        PrintPreviewBarItem48.Id = 216
        PrintPreviewBarItem48.Name = "PrintPreviewBarItem48"
        SuperToolTip150.FixedTooltipWidth = True
        ToolTipTitleItem150.Text = "Export to DOCX"
        ToolTipItem150.LeftIndent = 6
        ToolTipItem150.Text = "Export the document to DOCX and save it to the file on a disk."
        SuperToolTip150.Items.Add(ToolTipTitleItem150)
        SuperToolTip150.Items.Add(ToolTipItem150)
        SuperToolTip150.MaxWidth = 210
        PrintPreviewBarItem48.SuperTip = SuperToolTip150
        PrintPreviewBarItem49.Caption = "Image File"
        PrintPreviewBarItem49.Command = DevExpress.XtraPrinting.PrintingSystemCommand.ExportGraphic
        PrintPreviewBarItem49.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem49.Enabled = False
        PrintPreviewBarItem49.Id = 217
        PrintPreviewBarItem49.Name = "PrintPreviewBarItem49"
        SuperToolTip151.FixedTooltipWidth = True
        ToolTipTitleItem151.Text = "Export to Image"
        ToolTipItem151.LeftIndent = 6
        ToolTipItem151.Text = "Export the document to Image and save it to the file on a disk."
        SuperToolTip151.Items.Add(ToolTipTitleItem151)
        SuperToolTip151.Items.Add(ToolTipItem151)
        SuperToolTip151.MaxWidth = 210
        PrintPreviewBarItem49.SuperTip = SuperToolTip151
        PrintPreviewBarItem50.Caption = "Open"
        PrintPreviewBarItem50.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Open
        PrintPreviewBarItem50.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem50.Enabled = False
        PrintPreviewBarItem50.Id = 218
        PrintPreviewBarItem50.Name = "PrintPreviewBarItem50"
        SuperToolTip152.FixedTooltipWidth = True
        ToolTipTitleItem152.Text = "Open (Ctrl + O)"
        ToolTipItem152.LeftIndent = 6
        ToolTipItem152.Text = "Open a document."
        SuperToolTip152.Items.Add(ToolTipTitleItem152)
        SuperToolTip152.Items.Add(ToolTipItem152)
        SuperToolTip152.MaxWidth = 210
        PrintPreviewBarItem50.SuperTip = SuperToolTip152
        PrintPreviewBarItem51.Caption = "Save"
        PrintPreviewBarItem51.Command = DevExpress.XtraPrinting.PrintingSystemCommand.Save
        PrintPreviewBarItem51.ContextSpecifier = XrDesignRibbonController1
        PrintPreviewBarItem51.Enabled = False
        PrintPreviewBarItem51.Id = 219
        PrintPreviewBarItem51.Name = "PrintPreviewBarItem51"
        SuperToolTip153.FixedTooltipWidth = True
        ToolTipTitleItem153.Text = "Save (Ctrl + S)"
        ToolTipItem153.LeftIndent = 6
        ToolTipItem153.Text = "Save the document."
        SuperToolTip153.Items.Add(ToolTipTitleItem153)
        SuperToolTip153.Items.Add(ToolTipItem153)
        SuperToolTip153.MaxWidth = 210
        PrintPreviewBarItem51.SuperTip = SuperToolTip153
        btnSave.Caption = "Save"
        btnSave.Id = 226
        btnSave.ImageOptions.SvgImage = CType(resources.GetObject("btnSave.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        btnSave.Name = "btnSave"
        btnSave.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        cmbDataTable.Edit = Me.RepositoryItemComboBox2
        cmbDataTable.EditWidth = 75
        cmbDataTable.Id = 227
        cmbDataTable.Name = "cmbDataTable"
        cmbDataTable.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.SmallWithoutText
        Me.RepositoryItemComboBox2.AutoHeight = False
        Me.RepositoryItemComboBox2.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemComboBox2.Items.AddRange(New Object() {"Details", "Summary", "Multi"})
        Me.RepositoryItemComboBox2.Name = "RepositoryItemComboBox2"
        btnRefreshData.Caption = "Refresh Data"
        btnRefreshData.Id = 228
        btnRefreshData.ImageOptions.SvgImage = CType(resources.GetObject("btnRefreshData.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        btnRefreshData.Name = "btnRefreshData"
        btnRefreshData.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        btnRefreshWithTop100.Caption = "Top 100"
        btnRefreshWithTop100.Id = 229
        btnRefreshWithTop100.ImageOptions.SvgImage = CType(resources.GetObject("btnRefreshWithTop100.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        btnRefreshWithTop100.Name = "btnRefreshWithTop100"
        btnRefreshWithTop100.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        btnSearchData.Caption = "Run View"
        btnSearchData.Id = 230
        btnSearchData.ImageOptions.SvgImage = CType(resources.GetObject("btnSearchData.ImageOptions.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        btnSearchData.Name = "btnSearchData"
        btnSearchData.RibbonStyle = DevExpress.XtraBars.Ribbon.RibbonItemStyles.Large
        CommandBarEditItem8.Caption = "Language"
        CommandBarEditItem8.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Culture
        CommandBarEditItem8.Edit = Me.RepositoryItemLookUpEdit2
        CommandBarEditItem8.EditWidth = 140
        CommandBarEditItem8.Enabled = False
        CommandBarEditItem8.Id = 231
        CommandBarEditItem8.Name = "CommandBarEditItem8"
        SuperToolTip154.FixedTooltipWidth = True
        ToolTipTitleItem154.Text = "Language"
        ToolTipItem154.LeftIndent = 6
        ToolTipItem154.Text = "Specifies the language associated with the localizable property values. Every lan" &
    "guage can have its own set of property values."
        SuperToolTip154.Items.Add(ToolTipTitleItem154)
        SuperToolTip154.Items.Add(ToolTipItem154)
        SuperToolTip154.MaxWidth = 210
        CommandBarEditItem8.SuperTip = SuperToolTip154
        Me.RepositoryItemLookUpEdit2.AutoHeight = False
        Me.RepositoryItemLookUpEdit2.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.RepositoryItemLookUpEdit2.Name = "RepositoryItemLookUpEdit2"
        CommandBarCheckItem9.Caption = "Show Localizable Properties"
        CommandBarCheckItem9.CheckBoxVisibility = DevExpress.XtraBars.CheckBoxVisibility.BeforeText
        CommandBarCheckItem9.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.ShowLocalizableProperty
        CommandBarCheckItem9.Enabled = False
        CommandBarCheckItem9.Id = 232
        CommandBarCheckItem9.Name = "CommandBarCheckItem9"
        SuperToolTip155.FixedTooltipWidth = True
        ToolTipTitleItem155.Text = "Show Localizable Properties"
        ToolTipItem155.LeftIndent = 6
        ToolTipItem155.Text = "Filters the Properties window to display only localizable properties."
        SuperToolTip155.Items.Add(ToolTipTitleItem155)
        SuperToolTip155.Items.Add(ToolTipItem155)
        SuperToolTip155.MaxWidth = 210
        CommandBarCheckItem9.SuperTip = SuperToolTip155
        CommandBarItem6.Caption = "Expand All"
        CommandBarItem6.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.BandsExpand
        CommandBarItem6.Enabled = False
        CommandBarItem6.Id = 233
        CommandBarItem6.Name = "CommandBarItem6"
        SuperToolTip156.FixedTooltipWidth = True
        ToolTipTitleItem156.Text = "Expand All Bands"
        ToolTipItem156.LeftIndent = 6
        ToolTipItem156.Text = "Expand all bands on the design surface."
        SuperToolTip156.Items.Add(ToolTipTitleItem156)
        SuperToolTip156.Items.Add(ToolTipItem156)
        SuperToolTip156.MaxWidth = 210
        CommandBarItem6.SuperTip = SuperToolTip156
        CommandBarItem7.Caption = "Collapse All"
        CommandBarItem7.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.BandsCollapse
        CommandBarItem7.Enabled = False
        CommandBarItem7.Id = 234
        CommandBarItem7.Name = "CommandBarItem7"
        SuperToolTip157.FixedTooltipWidth = True
        ToolTipTitleItem157.Text = "Collapse All Bands"
        ToolTipItem157.LeftIndent = 6
        ToolTipItem157.Text = "Collapse all bands on the design surface."
        SuperToolTip157.Items.Add(ToolTipTitleItem157)
        SuperToolTip157.Items.Add(ToolTipItem157)
        SuperToolTip157.MaxWidth = 210
        CommandBarItem7.SuperTip = SuperToolTip157
        PrintPreviewStaticItem1.Caption = "Nothing"
        PrintPreviewStaticItem1.Id = 235
        PrintPreviewStaticItem1.LeftIndent = 1
        PrintPreviewStaticItem1.Name = "PrintPreviewStaticItem1"
        PrintPreviewStaticItem1.RightIndent = 1
        PrintPreviewStaticItem1.Type = "PageOfPages"
        ProgressBarEditItem1.Edit = RepositoryItemProgressBar1
        ProgressBarEditItem1.EditHeight = 12
        ProgressBarEditItem1.EditWidth = 150
        ProgressBarEditItem1.Id = 236
        ProgressBarEditItem1.Name = "ProgressBarEditItem1"
        ProgressBarEditItem1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        RepositoryItemProgressBar1.Name = "RepositoryItemProgressBar1"
        PrintPreviewBarItem6.Caption = "Stop"
        PrintPreviewBarItem6.Command = DevExpress.XtraPrinting.PrintingSystemCommand.StopPageBuilding
        PrintPreviewBarItem6.Enabled = False
        PrintPreviewBarItem6.Hint = "Stop"
        PrintPreviewBarItem6.Id = 237
        PrintPreviewBarItem6.Name = "PrintPreviewBarItem6"
        PrintPreviewBarItem6.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        CommandBarItem8.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        CommandBarItem8.Command = DevExpress.XtraReports.UserDesigner.ReportCommand.Escape
        CommandBarItem8.Enabled = False
        CommandBarItem8.Id = 238
        CommandBarItem8.Name = "CommandBarItem8"
        CommandBarItem8.PaintStyle = DevExpress.XtraBars.BarItemPaintStyle.CaptionGlyph
        PrintPreviewStaticItem2.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        PrintPreviewStaticItem2.AutoSize = DevExpress.XtraBars.BarStaticItemSize.None
        PrintPreviewStaticItem2.Caption = "100%"
        PrintPreviewStaticItem2.Id = 239
        PrintPreviewStaticItem2.Name = "PrintPreviewStaticItem2"
        PrintPreviewStaticItem2.Type = "ZoomFactorText"
        ZoomTrackBarEditItem1.Alignment = DevExpress.XtraBars.BarItemLinkAlignment.Right
        ZoomTrackBarEditItem1.Edit = RepositoryItemZoomTrackBar1
        ZoomTrackBarEditItem1.EditWidth = 140
        ZoomTrackBarEditItem1.Enabled = False
        ZoomTrackBarEditItem1.Id = 240
        ZoomTrackBarEditItem1.Name = "ZoomTrackBarEditItem1"
        ZoomTrackBarEditItem1.Range = New Integer() {10, 500}
        RepositoryItemZoomTrackBar1.Alignment = DevExpress.Utils.VertAlignment.Center
        RepositoryItemZoomTrackBar1.AllowFocused = False
        RepositoryItemZoomTrackBar1.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        RepositoryItemZoomTrackBar1.Maximum = 180
        RepositoryItemZoomTrackBar1.Name = "RepositoryItemZoomTrackBar1"
        RibbonPageCategory1.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(147, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(211, Byte), Integer))
        RibbonPageCategory1.Appearance.Options.UseBackColor = True
        RibbonPageCategory1.AutoStretchPageHeaders = True
        RibbonPageCategory1.Name = "RibbonPageCategory1"
        RibbonPageCategory1.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {Me.RibbonPage6})
        RibbonPageCategory1.Text = "Character Comb Tools"
        RibbonPageCategory1.Visible = False
        RibbonPage6.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {Me.XrDesignRibbonPageGroup18})
        RibbonPage6.Name = "RibbonPage6"
        RibbonPage6.Text = "Design"
        RibbonPage6.Visible = False
        XrDesignRibbonPageGroup18.AllowTextClipping = False
        XrDesignRibbonPageGroup18.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.[False]
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarCheckItem7)
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarCheckItem8)
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarEditItem1, True)
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarEditItem2)
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarEditItem3, True)
        XrDesignRibbonPageGroup18.ItemLinks.Add(Me.CommandBarEditItem4)
        XrDesignRibbonPageGroup18.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.TableToolsDesignCellSize
        XrDesignRibbonPageGroup18.Name = "XrDesignRibbonPageGroup18"
        XrDesignRibbonPageGroup18.Text = "Cell Size"
    End Sub
End Class
