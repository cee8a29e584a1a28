Partial Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponentPart7()
        '
        'RibbonPageCategory2
        '
        RibbonPageCategory2.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(203, Byte), Integer), CType(CType(29, Byte), Integer))
        RibbonPageCategory2.Appearance.Options.UseBackColor = True
        RibbonPageCategory2.AutoStretchPageHeaders = True
        RibbonPageCategory2.Name = "RibbonPageCategory2"
        RibbonPageCategory2.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage7})
        RibbonPageCategory2.Text = "Table Tools"
        RibbonPageCategory2.Visible = False
        '
        'RibbonPage7
        '
        RibbonPage7.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup19, XrDesignRibbonPageGroup20, XrDesignRibbonPageGroup21, XrDesignRibbonPageGroup22, XrDesignRibbonPageGroup23})
        RibbonPage7.Name = "RibbonPage7"
        RibbonPage7.Text = "Design"
        RibbonPage7.Visible = False
        '
        'XrDesignRibbonPageGroup19
        '
        XrDesignRibbonPageGroup19.AllowTextClipping = False
        XrDesignRibbonPageGroup19.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup19.ItemLinks.Add(CommandBarItem76)
        XrDesignRibbonPageGroup19.ItemLinks.Add(CommandBarItem77)
        XrDesignRibbonPageGroup19.ItemLinks.Add(CommandBarItem75)
        XrDesignRibbonPageGroup19.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Selection
        XrDesignRibbonPageGroup19.Name = "XrDesignRibbonPageGroup19"
        XrDesignRibbonPageGroup19.Text = "Select"
        '
        'XrDesignRibbonPageGroup20
        '
        XrDesignRibbonPageGroup20.AllowTextClipping = False
        XrDesignRibbonPageGroup20.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup20.ItemLinks.Add(CommandBarItem82)
        XrDesignRibbonPageGroup20.ItemLinks.Add(CommandBarItem83)
        XrDesignRibbonPageGroup20.ItemLinks.Add(CommandBarItem84)
        XrDesignRibbonPageGroup20.ItemLinks.Add(CommandBarItem85)
        XrDesignRibbonPageGroup20.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Insert
        XrDesignRibbonPageGroup20.Name = "XrDesignRibbonPageGroup20"
        XrDesignRibbonPageGroup20.Text = "Insert"
        '
        'XrDesignRibbonPageGroup21
        '
        XrDesignRibbonPageGroup21.AllowTextClipping = False
        XrDesignRibbonPageGroup21.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup21.ItemLinks.Add(CommandBarItem78)
        XrDesignRibbonPageGroup21.ItemLinks.Add(CommandBarItem79)
        XrDesignRibbonPageGroup21.ItemLinks.Add(CommandBarItem80)
        XrDesignRibbonPageGroup21.ItemLinks.Add(CommandBarItem81)
        XrDesignRibbonPageGroup21.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Delete
        XrDesignRibbonPageGroup21.Name = "XrDesignRibbonPageGroup21"
        XrDesignRibbonPageGroup21.Text = "Delete"
        '
        'XrDesignRibbonPageGroup22
        '
        XrDesignRibbonPageGroup22.AllowTextClipping = False
        XrDesignRibbonPageGroup22.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup22.ItemLinks.Add(CommandBarItem88)
        XrDesignRibbonPageGroup22.ItemLinks.Add(CommandBarItem89)
        XrDesignRibbonPageGroup22.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Merge
        XrDesignRibbonPageGroup22.Name = "XrDesignRibbonPageGroup22"
        XrDesignRibbonPageGroup22.Text = "Merge"
        '
        'XrDesignRibbonPageGroup23
        '
        XrDesignRibbonPageGroup23.AllowTextClipping = False
        XrDesignRibbonPageGroup23.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup23.ItemLinks.Add(CommandBarItem86)
        XrDesignRibbonPageGroup23.ItemLinks.Add(CommandBarItem87)
        XrDesignRibbonPageGroup23.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Distribute
        XrDesignRibbonPageGroup23.Name = "XrDesignRibbonPageGroup23"
        XrDesignRibbonPageGroup23.Text = "Distribute"
        '
        'RibbonPageCategory3
        '
        RibbonPageCategory3.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(163, Byte), Integer), CType(CType(73, Byte), Integer))
        RibbonPageCategory3.Appearance.Options.UseBackColor = True
        RibbonPageCategory3.AutoStretchPageHeaders = True
        RibbonPageCategory3.Name = "RibbonPageCategory3"
        RibbonPageCategory3.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage8})
        RibbonPageCategory3.Text = "Chart Tools"
        RibbonPageCategory3.Visible = False
        '
        'RibbonPage8
        '
        RibbonPage8.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup24, XrDesignRibbonPageGroup25, XrDesignRibbonPageGroup26, XrDesignRibbonPageGroup27, XrDesignRibbonPageGroup28})
        RibbonPage8.Name = "RibbonPage8"
        RibbonPage8.Text = "Design"
        RibbonPage8.Visible = False
        '
        'XrDesignRibbonPageGroup24
        '
        XrDesignRibbonPageGroup24.AllowTextClipping = False
        XrDesignRibbonPageGroup24.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup24.ItemLinks.Add(CommandBarItem103)
        XrDesignRibbonPageGroup24.ItemLinks.Add(CommandBarItem102)
        XrDesignRibbonPageGroup24.ItemLinks.Add(CommandBarItem101)
        XrDesignRibbonPageGroup24.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.ChartLayout
        XrDesignRibbonPageGroup24.Name = "XrDesignRibbonPageGroup24"
        XrDesignRibbonPageGroup24.Text = "Layout"
        '
        'XrDesignRibbonPageGroup25
        '
        XrDesignRibbonPageGroup25.AllowTextClipping = False
        XrDesignRibbonPageGroup25.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup25.ItemLinks.Add(CommandBarItem104)
        XrDesignRibbonPageGroup25.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Data
        XrDesignRibbonPageGroup25.Name = "XrDesignRibbonPageGroup25"
        XrDesignRibbonPageGroup25.Text = "Data"
        '
        'XrDesignRibbonPageGroup26
        '
        XrDesignRibbonPageGroup26.AllowTextClipping = False
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem106)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem107)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem108)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem109)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem110)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem111)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem112)
        XrDesignRibbonPageGroup26.ItemLinks.Add(CommandBarItem113)
        XrDesignRibbonPageGroup26.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Series
        XrDesignRibbonPageGroup26.Name = "XrDesignRibbonPageGroup26"
        XrDesignRibbonPageGroup26.Text = "Series"
        '
        'XrDesignRibbonPageGroup27
        '
        XrDesignRibbonPageGroup27.AllowTextClipping = False
        XrDesignRibbonPageGroup27.ItemLinks.Add(CommandBarItem114)
        XrDesignRibbonPageGroup27.ItemLinks.Add(CommandBarItem115)
        XrDesignRibbonPageGroup27.ItemLinks.Add(CommandBarItem116)
        XrDesignRibbonPageGroup27.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Annotations
        XrDesignRibbonPageGroup27.Name = "XrDesignRibbonPageGroup27"
        XrDesignRibbonPageGroup27.Text = "Annotations"
        '
        'XrDesignRibbonPageGroup28
        '
        XrDesignRibbonPageGroup28.AllowTextClipping = False
        XrDesignRibbonPageGroup28.ItemLinks.Add(CommandBarItem105)
        XrDesignRibbonPageGroup28.ItemLinks.Add(CommandGalleryBarItem3)
        XrDesignRibbonPageGroup28.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Appearance
        XrDesignRibbonPageGroup28.Name = "XrDesignRibbonPageGroup28"
        XrDesignRibbonPageGroup28.Text = "Appearance"
        '
        'RibbonPageCategory4
        '
        RibbonPageCategory4.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(201, Byte), Integer), CType(CType(89, Byte), Integer), CType(CType(156, Byte), Integer))
        RibbonPageCategory4.Appearance.Options.UseBackColor = True
        RibbonPageCategory4.AutoStretchPageHeaders = True
        RibbonPageCategory4.Name = "RibbonPageCategory4"
        RibbonPageCategory4.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage9})
        RibbonPageCategory4.Text = "Pivot Grid Tools"
        RibbonPageCategory4.Visible = False
        '
        'RibbonPage9
        '
        RibbonPage9.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup29, XrDesignRibbonPageGroup30, XrDesignRibbonPageGroup31, XrDesignRibbonPageGroup32})
        RibbonPage9.Name = "RibbonPage9"
        RibbonPage9.Text = "Design"
        RibbonPage9.Visible = False
        '
        'XrDesignRibbonPageGroup29
        '
        XrDesignRibbonPageGroup29.AllowTextClipping = False
        XrDesignRibbonPageGroup29.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup29.ItemLinks.Add(CommandBarItem90)
        XrDesignRibbonPageGroup29.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.ChartLayout
        XrDesignRibbonPageGroup29.Name = "XrDesignRibbonPageGroup29"
        XrDesignRibbonPageGroup29.Text = "Layout"
        '
        'XrDesignRibbonPageGroup30
        '
        XrDesignRibbonPageGroup30.AllowTextClipping = False
        XrDesignRibbonPageGroup30.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup30.ItemLinks.Add(CommandBarItem91)
        XrDesignRibbonPageGroup30.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Data
        XrDesignRibbonPageGroup30.Name = "XrDesignRibbonPageGroup30"
        XrDesignRibbonPageGroup30.Text = "Data"
        '
        'XrDesignRibbonPageGroup31
        '
        XrDesignRibbonPageGroup31.AllowTextClipping = False
        XrDesignRibbonPageGroup31.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup31.ItemLinks.Add(CommandBarItem93)
        XrDesignRibbonPageGroup31.ItemLinks.Add(CommandBarItem92)
        XrDesignRibbonPageGroup31.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Fields
        XrDesignRibbonPageGroup31.Name = "XrDesignRibbonPageGroup31"
        XrDesignRibbonPageGroup31.Text = "Fields"
        '
        'XrDesignRibbonPageGroup32
        '
        XrDesignRibbonPageGroup32.AllowTextClipping = False
        XrDesignRibbonPageGroup32.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem94)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem95)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem98, True)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem97)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem96)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem99, True)
        XrDesignRibbonPageGroup32.ItemLinks.Add(CommandBarItem100)
        XrDesignRibbonPageGroup32.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.PrintOptions
        XrDesignRibbonPageGroup32.Name = "XrDesignRibbonPageGroup32"
        XrDesignRibbonPageGroup32.Text = "Print Options"
        '
        'RibbonPageCategory5
        '
        RibbonPageCategory5.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(147, Byte), Integer), CType(CType(94, Byte), Integer), CType(CType(211, Byte), Integer))
        RibbonPageCategory5.Appearance.Options.UseBackColor = True
        RibbonPageCategory5.AutoStretchPageHeaders = True
        RibbonPageCategory5.Name = "RibbonPageCategory5"
        RibbonPageCategory5.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage10})
        RibbonPageCategory5.Text = "Bar Code Tools"
        RibbonPageCategory5.Visible = False
        '
        'RibbonPage10
        '
        RibbonPage10.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup33, XrDesignRibbonPageGroup34})
        RibbonPage10.Name = "RibbonPage10"
        RibbonPage10.Text = "Design"
        RibbonPage10.Visible = False
        '
        'XrDesignRibbonPageGroup33
        '
        XrDesignRibbonPageGroup33.AllowTextClipping = False
        XrDesignRibbonPageGroup33.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup33.ItemLinks.Add(CommandBarItem117)
        XrDesignRibbonPageGroup33.ItemLinks.Add(CommandBarItem118)
        XrDesignRibbonPageGroup33.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.View
        XrDesignRibbonPageGroup33.Name = "XrDesignRibbonPageGroup33"
        XrDesignRibbonPageGroup33.Text = "View"
        '
        'XrDesignRibbonPageGroup34
        '
        XrDesignRibbonPageGroup34.AllowTextClipping = False
        XrDesignRibbonPageGroup34.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup34.ItemLinks.Add(CommandGalleryBarItem2)
        XrDesignRibbonPageGroup34.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.BarCodeSymbology
        XrDesignRibbonPageGroup34.Name = "XrDesignRibbonPageGroup34"
        XrDesignRibbonPageGroup34.Text = "Symbology"
        '
        'RibbonPageCategory6
        '
        RibbonPageCategory6.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(157, Byte), Integer), CType(CType(0, Byte), Integer))
        RibbonPageCategory6.Appearance.Options.UseBackColor = True
        RibbonPageCategory6.AutoStretchPageHeaders = True
        RibbonPageCategory6.Name = "RibbonPageCategory6"
        RibbonPageCategory6.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage11})
        RibbonPageCategory6.Text = "Gauge Tools"
        RibbonPageCategory6.Visible = False
        '
        'RibbonPage11
        '
        RibbonPage11.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup35, XrDesignRibbonPageGroup36})
        RibbonPage11.Name = "RibbonPage11"
        RibbonPage11.Text = "Design"
        RibbonPage11.Visible = False
        '
        'XrDesignRibbonPageGroup35
        '
        XrDesignRibbonPageGroup35.AllowTextClipping = False
        XrDesignRibbonPageGroup35.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup35.ItemLinks.Add(CommandGalleryBarItem5)
        XrDesignRibbonPageGroup35.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.View
        XrDesignRibbonPageGroup35.Name = "XrDesignRibbonPageGroup35"
        XrDesignRibbonPageGroup35.Text = "View"
        '
        'XrDesignRibbonPageGroup36
        '
        XrDesignRibbonPageGroup36.AllowTextClipping = False
        XrDesignRibbonPageGroup36.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup36.ItemLinks.Add(CommandBarItem122)
        XrDesignRibbonPageGroup36.ItemLinks.Add(CommandBarItem123)
        XrDesignRibbonPageGroup36.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.GaugeTheme
        XrDesignRibbonPageGroup36.Name = "XrDesignRibbonPageGroup36"
        XrDesignRibbonPageGroup36.Text = "Theme"
        '
        'RibbonPageCategory7
        '
        RibbonPageCategory7.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(73, Byte), Integer), CType(CType(163, Byte), Integer), CType(CType(73, Byte), Integer))
        RibbonPageCategory7.Appearance.Options.UseBackColor = True
        RibbonPageCategory7.AutoStretchPageHeaders = True
        RibbonPageCategory7.Name = "RibbonPageCategory7"
        RibbonPageCategory7.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage12})
        RibbonPageCategory7.Text = "Sparkline Tools"
        RibbonPageCategory7.Visible = False
        '
        'RibbonPage12
        '
        RibbonPage12.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup37, XrDesignRibbonPageGroup38})
        RibbonPage12.Name = "RibbonPage12"
        RibbonPage12.Text = "Design"
        RibbonPage12.Visible = False
        '
        'XrDesignRibbonPageGroup37
        '
        XrDesignRibbonPageGroup37.AllowTextClipping = False
        XrDesignRibbonPageGroup37.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup37.ItemLinks.Add(CommandBarItem121)
        XrDesignRibbonPageGroup37.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Data
        XrDesignRibbonPageGroup37.Name = "XrDesignRibbonPageGroup37"
        XrDesignRibbonPageGroup37.Text = "Data"
        '
        'XrDesignRibbonPageGroup38
        '
        XrDesignRibbonPageGroup38.AllowTextClipping = False
        XrDesignRibbonPageGroup38.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup38.ItemLinks.Add(CommandGalleryBarItem4)
        XrDesignRibbonPageGroup38.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.View
        XrDesignRibbonPageGroup38.Name = "XrDesignRibbonPageGroup38"
        XrDesignRibbonPageGroup38.Text = "View"
        '
        'RibbonPageCategory8
        '
        RibbonPageCategory8.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(157, Byte), Integer), CType(CType(0, Byte), Integer))
        RibbonPageCategory8.Appearance.Options.UseBackColor = True
        RibbonPageCategory8.AutoStretchPageHeaders = True
        RibbonPageCategory8.Name = "RibbonPageCategory8"
        RibbonPageCategory8.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage13})
        RibbonPageCategory8.Text = "Shape Tools"
        RibbonPageCategory8.Visible = False
        '
        'RibbonPage13
        '
        RibbonPage13.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup39})
        RibbonPage13.Name = "RibbonPage13"
        RibbonPage13.Text = "Design"
        RibbonPage13.Visible = False
        '
        'XrDesignRibbonPageGroup39
        '
        XrDesignRibbonPageGroup39.AllowTextClipping = False
        XrDesignRibbonPageGroup39.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup39.ItemLinks.Add(CommandBarItem124)
        XrDesignRibbonPageGroup39.ItemLinks.Add(CommandGalleryBarItem6)
        XrDesignRibbonPageGroup39.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.View
        XrDesignRibbonPageGroup39.Name = "XrDesignRibbonPageGroup39"
        XrDesignRibbonPageGroup39.Text = "View"
        '
        'RibbonPageCategory9
        '
        RibbonPageCategory9.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(158, Byte), Integer), CType(CType(197, Byte), Integer), CType(CType(126, Byte), Integer))
        RibbonPageCategory9.Appearance.Options.UseBackColor = True
        RibbonPageCategory9.AutoStretchPageHeaders = True
        RibbonPageCategory9.Name = "RibbonPageCategory9"
        RibbonPageCategory9.Pages.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPage() {RibbonPage14})
        RibbonPageCategory9.Text = "Text Tools"
        RibbonPageCategory9.Visible = False
        '
        'RibbonPage14
        '
        RibbonPage14.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup40, XrDesignRibbonPageGroup41})
        RibbonPage14.Name = "RibbonPage14"
        RibbonPage14.Text = "Text"
        RibbonPage14.Visible = False
        '
        'XrDesignRibbonPageGroup40
        '
        XrDesignRibbonPageGroup40.AllowTextClipping = False
        XrDesignRibbonPageGroup40.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup40.ItemLinks.Add(CommandBarItem119)
        XrDesignRibbonPageGroup40.ItemLinks.Add(CommandBarItem120)
        XrDesignRibbonPageGroup40.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Design
        XrDesignRibbonPageGroup40.Name = "XrDesignRibbonPageGroup40"
        XrDesignRibbonPageGroup40.Text = "Design"
        '
        'XrDesignRibbonPageGroup41
        '
        XrDesignRibbonPageGroup41.AllowTextClipping = False
        XrDesignRibbonPageGroup41.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup41.ItemLinks.Add(CommandBarCheckItem3)
        XrDesignRibbonPageGroup41.ItemLinks.Add(CommandBarCheckItem4)
        XrDesignRibbonPageGroup41.ItemLinks.Add(CommandBarCheckItem5, True)
        XrDesignRibbonPageGroup41.ItemLinks.Add(CommandBarCheckItem6)
        XrDesignRibbonPageGroup41.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Options
        XrDesignRibbonPageGroup41.Name = "XrDesignRibbonPageGroup41"
        XrDesignRibbonPageGroup41.Text = "Behavior"
        '
        'RibbonPage1
        '
        RibbonPage1.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup1, XrDesignRibbonPageGroup2, XrDesignRibbonPageGroup3, XrDesignRibbonPageGroup4, XrDesignRibbonPageGroup5, XrDesignRibbonPageGroup6, XrDesignRibbonPageGroup7})
        RibbonPage1.Name = "RibbonPage1"
        RibbonPage1.Text = "Home"
        '
        'XrDesignRibbonPageGroup1
        '
        XrDesignRibbonPageGroup1.AllowTextClipping = False
        XrDesignRibbonPageGroup1.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup1.ItemLinks.Add(btnSave)
        XrDesignRibbonPageGroup1.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Report
        XrDesignRibbonPageGroup1.Name = "XrDesignRibbonPageGroup1"
        XrDesignRibbonPageGroup1.Text = "Report"
        '
        'XrDesignRibbonPageGroup2
        '
        XrDesignRibbonPageGroup2.AllowTextClipping = False
        XrDesignRibbonPageGroup2.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup2.ItemLinks.Add(cmbDataTable)
        XrDesignRibbonPageGroup2.ItemLinks.Add(btnSearchData)
        XrDesignRibbonPageGroup2.ItemLinks.Add(btnRefreshData)
        XrDesignRibbonPageGroup2.ItemLinks.Add(btnRefreshWithTop100)
        XrDesignRibbonPageGroup2.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Data
        XrDesignRibbonPageGroup2.Name = "XrDesignRibbonPageGroup2"
        XrDesignRibbonPageGroup2.Text = "Data"
        '
        'XrDesignRibbonPageGroup3
        '
        XrDesignRibbonPageGroup3.AllowTextClipping = False
        XrDesignRibbonPageGroup3.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup3.ItemLinks.Add(CommandBarItem14)
        XrDesignRibbonPageGroup3.ItemLinks.Add(CommandBarItem15)
        XrDesignRibbonPageGroup3.ItemLinks.Add(CommandBarItem16)
        XrDesignRibbonPageGroup3.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Clipboard
        XrDesignRibbonPageGroup3.Name = "XrDesignRibbonPageGroup3"
        XrDesignRibbonPageGroup3.Text = "Clipboard"
        '
        'XrDesignRibbonPageGroup4
        '
        XrDesignRibbonPageGroup4.AllowTextClipping = False
        XrDesignRibbonPageGroup4.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup4.ItemLinks.Add(XrDesignBarButtonGroup1)
        XrDesignRibbonPageGroup4.ItemLinks.Add(XrDesignBarButtonGroup2)
        XrDesignRibbonPageGroup4.ItemLinks.Add(XrDesignBarButtonGroup3)
        XrDesignRibbonPageGroup4.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Font
        XrDesignRibbonPageGroup4.Name = "XrDesignRibbonPageGroup4"
        XrDesignRibbonPageGroup4.Text = "Font"
        '
        'XrDesignRibbonPageGroup5
        '
        XrDesignRibbonPageGroup5.AllowTextClipping = False
        XrDesignRibbonPageGroup5.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup5.ItemLinks.Add(XrDesignBarButtonGroup4)
        XrDesignRibbonPageGroup5.ItemLinks.Add(XrDesignBarButtonGroup5)
        XrDesignRibbonPageGroup5.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Alignment
        XrDesignRibbonPageGroup5.Name = "XrDesignRibbonPageGroup5"
        XrDesignRibbonPageGroup5.Text = "Alignment"
        '
        'XrDesignRibbonPageGroup6
        '
        XrDesignRibbonPageGroup6.AllowTextClipping = False
        XrDesignRibbonPageGroup6.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup6.ItemLinks.Add(XrDesignBarButtonGroup6)
        XrDesignRibbonPageGroup6.ItemLinks.Add(XrDesignBarButtonGroup7)
        XrDesignRibbonPageGroup6.ItemLinks.Add(XrDesignBarButtonGroup8)
        XrDesignRibbonPageGroup6.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Borders
        XrDesignRibbonPageGroup6.Name = "XrDesignRibbonPageGroup6"
        XrDesignRibbonPageGroup6.Text = "Borders"
        '
        'XrDesignRibbonPageGroup7
        '
        XrDesignRibbonPageGroup7.AllowTextClipping = False
        XrDesignRibbonPageGroup7.ItemLinks.Add(CommandBarItem31)
        XrDesignRibbonPageGroup7.ItemLinks.Add(CommandGalleryBarItem1)
        XrDesignRibbonPageGroup7.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Styles
        XrDesignRibbonPageGroup7.Name = "XrDesignRibbonPageGroup7"
        XrDesignRibbonPageGroup7.Text = "Styles"
        '
        'RibbonPage2
        '
        RibbonPage2.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup8, XrDesignRibbonPageGroup9, XrDesignRibbonPageGroup10, XrDesignRibbonPageGroup11})
        RibbonPage2.Name = "RibbonPage2"
        RibbonPage2.Text = "Layout"
        '
        'XrDesignRibbonPageGroup8
        '
        XrDesignRibbonPageGroup8.AllowTextClipping = False
        XrDesignRibbonPageGroup8.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup8.ItemLinks.Add(XrDesignBarButtonGroup9)
        XrDesignRibbonPageGroup8.ItemLinks.Add(XrDesignBarButtonGroup10)
        XrDesignRibbonPageGroup8.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.TableAlignment
        XrDesignRibbonPageGroup8.Name = "XrDesignRibbonPageGroup8"
        XrDesignRibbonPageGroup8.Text = "Alignment"
        '
        'XrDesignRibbonPageGroup9
        '
        XrDesignRibbonPageGroup9.AllowTextClipping = False
        XrDesignRibbonPageGroup9.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup9.ItemLinks.Add(CommandBarItem39)
        XrDesignRibbonPageGroup9.ItemLinks.Add(CommandBarItem47)
        XrDesignRibbonPageGroup9.ItemLinks.Add(CommandBarItem62)
        XrDesignRibbonPageGroup9.ItemLinks.Add(XrDesignBarButtonGroup11)
        XrDesignRibbonPageGroup9.ItemLinks.Add(XrDesignBarButtonGroup12)
        XrDesignRibbonPageGroup9.ItemLinks.Add(XrDesignBarButtonGroup13)
        XrDesignRibbonPageGroup9.ItemLinks.Add(XrDesignBarButtonGroup14)
        XrDesignRibbonPageGroup9.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.ChartAndPivotGridLayout
        XrDesignRibbonPageGroup9.Name = "XrDesignRibbonPageGroup9"
        XrDesignRibbonPageGroup9.Text = "Layout"
        '
        'XrDesignRibbonPageGroup10
        '
        XrDesignRibbonPageGroup10.AllowTextClipping = False
        XrDesignRibbonPageGroup10.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup10.ItemLinks.Add(CommandBarItem60)
        XrDesignRibbonPageGroup10.ItemLinks.Add(CommandBarItem61)
        XrDesignRibbonPageGroup10.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Arranging
        XrDesignRibbonPageGroup10.Name = "XrDesignRibbonPageGroup10"
        XrDesignRibbonPageGroup10.Text = "Arranging"
        '
        'XrDesignRibbonPageGroup11
        '
        XrDesignRibbonPageGroup11.AllowTextClipping = False
        XrDesignRibbonPageGroup11.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup11.ItemLinks.Add(CommandBarCheckItem1)
        XrDesignRibbonPageGroup11.ItemLinks.Add(CommandBarCheckItem2)
        XrDesignRibbonPageGroup11.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Snapping
        XrDesignRibbonPageGroup11.Name = "XrDesignRibbonPageGroup11"
        XrDesignRibbonPageGroup11.Text = "Snapping"
        '
        'RibbonPage3
        '
        RibbonPage3.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup12, XrDesignRibbonPageGroup13})
        RibbonPage3.Name = "RibbonPage3"
        RibbonPage3.Text = "Page"
        '
        'XrDesignRibbonPageGroup12
        '
        XrDesignRibbonPageGroup12.AllowTextClipping = False
        XrDesignRibbonPageGroup12.ItemLinks.Add(CommandBarItem65)
        XrDesignRibbonPageGroup12.ItemLinks.Add(CommandBarItem64)
        XrDesignRibbonPageGroup12.ItemLinks.Add(CommandBarItem63)
        XrDesignRibbonPageGroup12.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.PageSetup
        XrDesignRibbonPageGroup12.Name = "XrDesignRibbonPageGroup12"
        XrDesignRibbonPageGroup12.Text = "Page Setup"
        '
        'XrDesignRibbonPageGroup13
        '
        XrDesignRibbonPageGroup13.AllowTextClipping = False
        XrDesignRibbonPageGroup13.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup13.ItemLinks.Add(CommandColorBarItem4)
        XrDesignRibbonPageGroup13.ItemLinks.Add(CommandBarItem66)
        XrDesignRibbonPageGroup13.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Appearance
        XrDesignRibbonPageGroup13.Name = "XrDesignRibbonPageGroup13"
        XrDesignRibbonPageGroup13.Text = "Appearance"
        '
        'RibbonPage4
        '
        RibbonPage4.Groups.AddRange(New DevExpress.XtraBars.Ribbon.RibbonPageGroup() {XrDesignRibbonPageGroup14, XrDesignRibbonPageGroup43, XrDesignRibbonPageGroup42, XrDesignRibbonPageGroup15, XrDesignRibbonPageGroup16})
        RibbonPage4.Name = "RibbonPage4"
        RibbonPage4.Text = "View"
        '
        'XrDesignRibbonPageGroup14
        '
        XrDesignRibbonPageGroup14.AllowTextClipping = False
        XrDesignRibbonPageGroup14.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup14.ItemLinks.Add(CommandBarItem67)
        XrDesignRibbonPageGroup14.ItemLinks.Add(CommandBarItem68)
        XrDesignRibbonPageGroup14.ItemLinks.Add(CommandBarItem69, True)
        XrDesignRibbonPageGroup14.ItemLinks.Add(CommandBarItem70)
        XrDesignRibbonPageGroup14.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.BandsAndParts
        XrDesignRibbonPageGroup14.Name = "XrDesignRibbonPageGroup14"
        XrDesignRibbonPageGroup14.Text = "Show"
        '
        'XrDesignRibbonPageGroup43
        '
        XrDesignRibbonPageGroup43.AllowTextClipping = False
        XrDesignRibbonPageGroup43.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup43.ItemLinks.Add(CommandBarItem6)
        XrDesignRibbonPageGroup43.ItemLinks.Add(CommandBarItem7)
        XrDesignRibbonPageGroup43.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Bands
        XrDesignRibbonPageGroup43.Name = "XrDesignRibbonPageGroup43"
        XrDesignRibbonPageGroup43.Text = "Bands"
        '
        'XrDesignRibbonPageGroup42
        '
        XrDesignRibbonPageGroup42.AllowTextClipping = False
        XrDesignRibbonPageGroup42.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.True
        XrDesignRibbonPageGroup42.ItemLinks.Add(CommandBarEditItem8)
        XrDesignRibbonPageGroup42.ItemLinks.Add(CommandBarCheckItem9)
        XrDesignRibbonPageGroup42.Kind = DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroupKind.Localization
        XrDesignRibbonPageGroup42.Name = "XrDesignRibbonPageGroup42"
        XrDesignRibbonPageGroup42.Text = "Localization"
        '
        'XrDesignRibbonPageGroup15
        '
        XrDesignRibbonPageGroup15.AllowTextClipping = False
        XrDesignRibbonPageGroup15.CaptionButtonVisible = DevExpress.Utils.DefaultBoolean.False
        XrDesignRibbonPageGroup15.ItemLinks.Add(CommandBarItem73)
        XrDesignRibbonPageGroup15.ItemLinks.Add(CommandBarItem71)
    End Sub

End Class
