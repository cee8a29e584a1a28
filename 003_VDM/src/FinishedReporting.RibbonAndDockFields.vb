' Declares the fields for a report designer's user interface as one part of a partial ribbon form.
' The fields cover a ribbon controller and ribbon, designer command items and editors, contextual
' and standard ribbon pages with their groups, and print preview items. They also cover a status
' bar, dock panels with their content containers, and two state flags. The code holds declarations
' only, and each field starts as Nothing (or False) until it is assigned. Nearly every field is
' WithEvents, so handlers bound with Handles follow whatever instance a field holds, and the order
' of assignment decides when those handlers start receiving events.
Imports System.ComponentModel
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraBars.Docking
Imports DevExpress.XtraEditors
Imports System.Net.Mail

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FinishedReporting
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IFinishedReportDesignerBridgitHost
    Implements IFinishedReportDesignerAsyncContextHost

    ''' <summary>
    ''' The ribbon controller from the XtraReports designer library, which links ribbon command
    ''' items to report designer commands. Handles clauses on this field react only while it holds
    ''' an instance; while it is Nothing, those handlers are not attached to anything.
    ''' </summary>
    Friend WithEvents XrDesignRibbonController1 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonController
    ''' <summary>
    ''' The ribbon that hosts the pages, page groups and bar items declared here. With Friend
    ''' access, any code in the same assembly can read or replace it. Replacing the field does not
    ''' move or remove a control already placed on the form; it only changes which instance this
    ''' name and its Handles-bound handlers refer to.
    ''' </summary>
    Friend WithEvents RibbonControl1 As DevExpress.XtraBars.Ribbon.RibbonControl
    ''' <summary>
    ''' A menu type that a ribbon can show from its application button. The declaration does not
    ''' attach it to RibbonControl1; that link is made through the ribbon's own properties, so the
    ''' field alone has no visible effect.
    ''' </summary>
    Friend WithEvents ApplicationMenu1 As DevExpress.XtraBars.Ribbon.ApplicationMenu
    ''' <summary>
    ''' These command items are all WithEvents. Assigning a different instance to one of them moves
    ''' its Handles-bound event handlers to that instance.
    ''' </summary>
    Friend WithEvents CommandBarItem125 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    ''' <summary>
    ''' The numeric suffixes in this run are not contiguous. CommandBarItem5 is followed by
    ''' CommandBarItem10, and CommandBarItem27 by CommandBarItem31. Code that builds field names by
    ''' counting, for example looking up "CommandBarItem" plus 1 to 58 through reflection, would ask
    ''' for names that have no field here.
    ''' </summary>
    Friend WithEvents CommandBarItem126 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem1 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem2 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem3 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem4 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem5 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem10 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem11 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem12 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem13 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem14 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem15 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem16 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    ''' <summary>
    ''' A bar item that shows an in-place editor. The editor comes from the repository item assigned
    ''' to its Edit property, so the combo box repository items on the next lines take effect only
    ''' once they are linked that way; declaration order does not pair them.
    ''' </summary>
    Friend WithEvents BarEditItem1 As DevExpress.XtraBars.BarEditItem
    ''' <summary>
    ''' A repository item from the designer library. A repository item holds editor settings and can
    ''' be shared by several bar edit items, rather than being a control with its own place on the
    ''' form.
    ''' </summary>
    Friend WithEvents RecentlyUsedItemsComboBox1 As DevExpress.XtraReports.UserDesigner.RecentlyUsedItemsComboBox
    Friend WithEvents BarEditItem2 As DevExpress.XtraBars.BarEditItem
    ''' <summary>
    ''' A designer-specific combo box repository item. It is distinct from the plain
    ''' RepositoryItemComboBox2 declared at the end of the field list, and either one only matters
    ''' once it is assigned as an editor.
    ''' </summary>
    Friend WithEvents DesignRepositoryItemComboBox1 As DevExpress.XtraReports.UserDesigner.DesignRepositoryItemComboBox
    ''' <summary>
    ''' A library bar item that presents a list of the designer's dock panels. It is the one field
    ''' of this type here.
    ''' </summary>
    Friend WithEvents BarDockPanelsListItem1 As DevExpress.XtraReports.UserDesigner.BarDockPanelsListItem
    Friend WithEvents CommandBarItem17 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem18 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem19 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    ''' <summary>
    ''' CommandColorBarItem1 to CommandColorBarItem3 are the only color command items in the file.
    ''' They are declared with their own type rather than as CommandBarItem, so searches or casts
    ''' that name CommandBarItem should be checked against them separately.
    ''' </summary>
    Friend WithEvents CommandColorBarItem1 As DevExpress.XtraReports.UserDesigner.CommandColorBarItem
    Friend WithEvents CommandColorBarItem2 As DevExpress.XtraReports.UserDesigner.CommandColorBarItem
    Friend WithEvents CommandBarItem20 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem21 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem22 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem23 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem24 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem25 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem26 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem27 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem31 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem32 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem33 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem34 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem35 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem36 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem37 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandColorBarItem3 As DevExpress.XtraReports.UserDesigner.CommandColorBarItem
    Friend WithEvents CommandBarItem38 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem39 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem40 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem41 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem42 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem43 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem44 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem45 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem46 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem47 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem48 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem49 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem50 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem51 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem52 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem53 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem54 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem55 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem56 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem57 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    Friend WithEvents CommandBarItem58 As DevExpress.XtraReports.UserDesigner.CommandBarItem
    ''' <summary>
    ''' Print preview command items numbered 24 through 51, which makes 28 fields of this type. They
    ''' come from the printing preview namespace rather than the designer namespace. They are the
    ''' kind of item the preview page groups declared further down hold.
    ''' </summary>
    Friend WithEvents PrintPreviewBarItem24 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem25 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem26 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem27 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem28 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem29 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem30 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem31 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem32 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem33 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem34 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem35 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem36 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem37 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem38 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem39 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem40 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem41 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem42 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem43 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem44 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem45 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem46 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem47 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem48 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem49 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem50 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    Friend WithEvents PrintPreviewBarItem51 As DevExpress.XtraPrinting.Preview.PrintPreviewBarItem
    ''' <summary>
    ''' Each contextual block from here follows one pattern: a page category for one kind of report
    ''' control, one context page inside it, then that page's groups. Group numbering runs on across
    ''' blocks, so XrDesignRibbonPageGroup18 here and XrDesignRibbonPageGroup19 in the next block
    ''' are declared under different pages.
    ''' </summary>
    Friend WithEvents RibbonPageCategory1 As DevExpress.XtraReports.UserDesigner.XRCharacterCombRibbonPageCategory
    Friend WithEvents RibbonPage6 As DevExpress.XtraReports.UserDesigner.XRCharacterCombDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup18 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    ''' <summary>
    ''' The table and chart blocks each declare five page groups (19 to 23 and 24 to 28), the
    ''' largest counts among the contextual pages. The pivot grid block has four, the barcode,
    ''' gauge, sparkline and label blocks have two each, and the shape block has one.
    ''' </summary>
    Friend WithEvents RibbonPageCategory2 As DevExpress.XtraReports.UserDesigner.XRTableRibbonPageCategory
    Friend WithEvents RibbonPage7 As DevExpress.XtraReports.UserDesigner.XRTableDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup19 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup20 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup21 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup22 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup23 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory3 As DevExpress.XtraReports.UserDesigner.XRChartRibbonPageCategory
    Friend WithEvents RibbonPage8 As DevExpress.XtraReports.UserDesigner.XRChartDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup24 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup25 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup26 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup27 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup28 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory4 As DevExpress.XtraReports.UserDesigner.XRPivotGridRibbonPageCategory
    Friend WithEvents RibbonPage9 As DevExpress.XtraReports.UserDesigner.XRPivotGridDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup29 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup30 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup31 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup32 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory5 As DevExpress.XtraReports.UserDesigner.XRBarCodeRibbonPageCategory
    Friend WithEvents RibbonPage10 As DevExpress.XtraReports.UserDesigner.XRBarcodeDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup33 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup34 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory6 As DevExpress.XtraReports.UserDesigner.XRGaugeRibbonPageCategory
    Friend WithEvents RibbonPage11 As DevExpress.XtraReports.UserDesigner.XRGaugeDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup35 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup36 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory7 As DevExpress.XtraReports.UserDesigner.XRSparklineRibbonPageCategory
    Friend WithEvents RibbonPage12 As DevExpress.XtraReports.UserDesigner.XRSparklineDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup37 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup38 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory8 As DevExpress.XtraReports.UserDesigner.XRShapeRibbonPageCategory
    Friend WithEvents RibbonPage13 As DevExpress.XtraReports.UserDesigner.XRShapeDesignContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup39 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPageCategory9 As DevExpress.XtraReports.UserDesigner.XRLabelRibbonPageCategory
    ''' <summary>
    ''' The label category's page is declared with a text context page type, while the other eight
    ''' categories use design context page types. Code that selects pages by exact type should
    ''' account for this difference.
    ''' </summary>
    Friend WithEvents RibbonPage14 As DevExpress.XtraReports.UserDesigner.XRLabelTextContextRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup40 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup41 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    ''' <summary>
    ''' The standard pages follow the contextual ones: home, layout, page, view and scripts, named
    ''' RibbonPage1 to RibbonPage5. By declaration order, page groups 1 to 17 fall under them as
    ''' seven, four, two, three and one; for example the layout page has groups 8 to 11.
    ''' </summary>
    Friend WithEvents RibbonPage1 As DevExpress.XtraReports.UserDesigner.XRHomeRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup1 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup2 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup3 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup4 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup5 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup6 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup7 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPage2 As DevExpress.XtraReports.UserDesigner.XRLayoutRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup8 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup9 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup10 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup11 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPage3 As DevExpress.XtraReports.UserDesigner.XRPageRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup12 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup13 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPage4 As DevExpress.XtraReports.UserDesigner.XRViewRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup14 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup15 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents XrDesignRibbonPageGroup16 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    Friend WithEvents RibbonPage5 As DevExpress.XtraReports.UserDesigner.XRScriptsRibbonPage
    Friend WithEvents XrDesignRibbonPageGroup17 As DevExpress.XtraReports.UserDesigner.XRDesignRibbonPageGroup
    ''' <summary>
    ''' The print preview page is declared last, even though its number, 15, follows the contextual
    ''' pages 6 to 14. Its eight groups use the preview group type, which is separate from the
    ''' designer page group type used above.
    ''' </summary>
    Friend WithEvents RibbonPage15 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPage
    Friend WithEvents PrintPreviewRibbonPageGroup1 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup2 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup3 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup4 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup5 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup6 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup7 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    Friend WithEvents PrintPreviewRibbonPageGroup8 As DevExpress.XtraPrinting.Preview.PrintPreviewRibbonPageGroup
    ''' <summary>
    ''' The ribbon form's status bar. It is a separate control from RibbonControl1 and is tied to
    ''' the ribbon through the ribbon's properties rather than through this declaration.
    ''' </summary>
    Friend WithEvents RibbonStatusBar1 As DevExpress.XtraBars.Ribbon.RibbonStatusBar
    ''' <summary>
    ''' panelContainer fields use the plain docking DockPanel type, unlike the designer-specific
    ''' panels. In the docking library one panel can hold others as tabs or splits. Which designer
    ''' panels sit inside which container is decided where the panels are docked, not by these
    ''' declarations.
    ''' </summary>
    Friend WithEvents panelContainer4 As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents GroupAndSortDockPanel1 As DevExpress.XtraReports.UserDesigner.GroupAndSortDockPanel
    ''' <summary>
    ''' Each of the six designer dock panels here is paired with a DesignControlContainer field
    ''' named after it with a _Container suffix. The container is the panel's client area that holds
    ''' its content. Keep each panel and its container consistent when replacing either one.
    ''' </summary>
    Friend WithEvents GroupAndSortDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    Friend WithEvents ErrorListDockPanel1 As DevExpress.XtraReports.UserDesigner.ErrorListDockPanel
    Friend WithEvents ErrorListDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    ''' <summary>
    ''' panelContainer1, panelContainer2 and panelContainer3 share the plain DockPanel type with
    ''' panelContainer4. Together they are the four container panels declared in the file, and they
    ''' sit interleaved with the designer panels they are named near.
    ''' </summary>
    Friend WithEvents panelContainer1 As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents panelContainer2 As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents ReportExplorerDockPanel1 As DevExpress.XtraReports.UserDesigner.ReportExplorerDockPanel
    Friend WithEvents ReportExplorerDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    Friend WithEvents FieldListDockPanel1 As DevExpress.XtraReports.UserDesigner.FieldListDockPanel
    Friend WithEvents FieldListDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    ''' <summary>
    ''' panelContainer3 is declared just before the property grid and report gallery panels. The
    ''' declaration itself does not place those panels inside it.
    ''' </summary>
    Friend WithEvents panelContainer3 As DevExpress.XtraBars.Docking.DockPanel
    Friend WithEvents PropertyGridDockPanel1 As DevExpress.XtraReports.UserDesigner.PropertyGridDockPanel
    Friend WithEvents PropertyGridDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    Friend WithEvents ReportGalleryDockPanel1 As DevExpress.XtraReports.UserDesigner.ReportGalleryDockPanel
    Friend WithEvents ReportGalleryDockPanel1_Container As DevExpress.XtraReports.UserDesigner.DesignControlContainer
    ''' <summary>
    ''' A plain XtraEditors combo box repository item and the last WithEvents field in the file. It
    ''' is separate from DesignRepositoryItemComboBox1. Like any repository item, it takes effect
    ''' only once assigned as an editor, for example through a bar edit item's Edit property.
    ''' </summary>
    Friend WithEvents RepositoryItemComboBox2 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox

    ''' <summary>
    ''' This field is Public, so code outside the form can set it at any time. It starts as False.
    ''' </summary>
    Public UpdateData As Boolean
    ''' <summary>
    ''' This starts as False. Setting it after the chat is set up lets later calls skip repeated
    ''' setup and avoid wiring the same handlers again.
    ''' </summary>
    Private designerChatInitialized As Boolean

End Class
