' Declares the controls and state fields of a DevExpress XtraForm wizard for setting up a
' scheduled export job. The controls cover, for each export section, a file name, export folder,
' date format, format toggles and per-format option grids, plus bar-item menus grouped by section
' and format, mail fields, and PowerShell and command post-processing text. The class is Partial,
' so these declarations merge with the form's other parts into one type. Most controls are Friend
' WithEvents fields, which lets Handles clauses in any part bind to them. Every such field is
' Nothing until code assigns a control to it, while a few Public and Private fields at the end
' hold a job object, flags and mouse-related values that persist between method calls.
Namespace PELLANIA
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Numbered labels such as LabelControl7 carry no hint of their caption in the field name, so
    ''' confirm which label a number refers to before reusing or renaming it; renaming a WithEvents
    ''' field also requires renaming it in every Handles clause that lists it.
    ''' </summary>
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' TxtDetailsFileName is a TextEdit, which exposes both Text, a String, and EditValue, an
    ''' Object that may be Nothing; code that compares or combines the file name is steadier when it
    ''' reads the same one of the two every time.
    ''' </summary>
    Friend WithEvents TxtDetailsFileName As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' The ten format toggles and the ten format tabs use the same format names: PDF, XLSX, XLS,
    ''' HTML, MHT, RTF, DOCX, CSV, Text and Image.
    ''' </summary>
    Friend WithEvents ChkDetailsRTF As DevExpress.XtraEditors.CheckButton
    ''' <summary>
    ''' A CheckButton stays pressed after a click; each click flips its Checked property and raises
    ''' CheckedChanged, which a Handles clause can catch because the field is WithEvents. Setting
    ''' Checked from code raises the same event, so a handler that writes Checked on another button
    ''' can set off that button's handler too.
    ''' </summary>
    Friend WithEvents ChkDetailsXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsMHT As DevExpress.XtraEditors.CheckButton
    ''' <summary>
    ''' The order in which these toggles are declared has no effect on where they appear or on tab
    ''' order; layout comes from each control's Location, Dock and parent, and focus order from
    ''' TabIndex.
    ''' </summary>
    Friend WithEvents ChkDetailsXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkDetailsPDF As DevExpress.XtraEditors.CheckButton
    ''' <summary>
    ''' A WizardPage holds its child controls in its own Controls collection; controls on a page
    ''' that is not currently shown still keep their values, so code running while another page is
    ''' shown can read this page's toggles and text boxes.
    ''' </summary>
    Friend WithEvents WizardPageSummary As DevExpress.XtraWizard.WizardPage
    ''' <summary>
    ''' The summary toggles repeat the details set under their own names, and nothing in these
    ''' declarations groups them into an array or collection, so any change to how toggles are read
    ''' has to be made for each section's fields in turn.
    ''' </summary>
    Friend WithEvents ChkSummaryRTF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryXLSX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryImage As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryDOCX As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryText As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryMHT As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryXLS As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryHTML As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryCSV As DevExpress.XtraEditors.CheckButton
    Friend WithEvents ChkSummaryPDF As DevExpress.XtraEditors.CheckButton
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The date format box takes free text. When a string is used as a .NET date format, a single
    ''' character that is not a standard specifier makes DateTime.ToString throw FormatException,
    ''' while longer custom patterns copy unknown letters through unchanged.
    ''' </summary>
    Friend WithEvents TxtSummaryDateFormat As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' The before and after date options are two separate CheckEdit fields, not one radio group, so
    ''' both can be checked at once unless they are grouped through RadioGroupIndex or code clears
    ''' one when the other is set.
    ''' </summary>
    Friend WithEvents ChkSummaryAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkSummaryAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The export location box accepts typed text as well as a path picked with
    ''' BtnSummaryExportLocation; a typed folder may not exist, and Directory.Exists reports whether
    ''' it does before anything is written into it.
    ''' </summary>
    Friend WithEvents TxtSummaryExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryFileName As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' An XtraTabControl shows one page at a time, chosen by SelectedTabPage; a page hidden through
    ''' its PageVisible property stays in TabPages, so a hidden page's grid can still be read and
    ''' written.
    ''' </summary>
    Friend WithEvents TabControlSummary As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageSummaryPDF As DevExpress.XtraTab.XtraTabPage
    ''' <summary>
    ''' A PropertyDescriptionControl shows the description of the focused row of the
    ''' PropertyGridControl assigned to its PropertyGrid property; until that link is made it shows
    ''' nothing.
    ''' </summary>
    Friend WithEvents PropertyDescriptionSummaryPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    ''' <summary>
    ''' A PropertyGridControl lists the properties of the object in its SelectedObject and writes
    ''' each edit straight into that object, so the PDF options edited here live in whatever object
    ''' is assigned, not in the grid.
    ''' </summary>
    Friend WithEvents PropertyGridSummaryPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridSummaryCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageSummaryText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionSummaryText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    ''' <summary>
    ''' The finished report keeps its own pair of date position checks, separate from the summary
    ''' pair, so a setting made in one section is not shared with another.
    ''' </summary>
    Friend WithEvents ChkFinishedReportAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkFinishedReportAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl23 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl24 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportFileName As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' Ten tab page fields, PDF through Image, each come with their own grid and description
    ''' control for the finished report, so an option read from one format's grid never reflects the
    ''' grid of another format.
    ''' </summary>
    Friend WithEvents TabControlFinishedReport As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents TabPageFinishedReportPDF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportPDF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportPDF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportXLSX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportXLSX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportXLSX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportXLS As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportXLS As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportXLS As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportHTML As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportHTML As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportHTML As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportMHT As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportMHT As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportMHT As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportRTF As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportRTF As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportRTF As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportDOCX As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportDOCX As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportDOCX As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportCSV As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportCSV As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportCSV As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportText As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportText As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportText As DevExpress.XtraVerticalGrid.PropertyGridControl
    Friend WithEvents TabPageFinishedReportImage As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents PropertyDescriptionFinishedReportImage As DevExpress.XtraVerticalGrid.PropertyDescriptionControl
    Friend WithEvents PropertyGridFinishedReportImage As DevExpress.XtraVerticalGrid.PropertyGridControl
    ''' <summary>
    ''' Each section has its own export CheckEdit. Checked is a Boolean, and CheckState adds an
    ''' Indeterminate value that appears only when Properties.AllowGrayed is on, so reading Checked
    ''' is enough for a plain two-state box.
    ''' </summary>
    Friend WithEvents ChkExportFinishedReport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportPivot As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportSummary As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkExportChart As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkInsights As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' These export location buttons all use the one FBDExportLocation dialog. ShowDialog returns
    ''' DialogResult.OK only when the choice is confirmed, and after Cancel the dialog's
    ''' SelectedPath stays as it was, so checking the result keeps a cancelled pick from overwriting
    ''' a section's folder.
    ''' </summary>
    Friend WithEvents BtnDetailExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSummaryExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnPivotExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnChartExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFRExportLocation As DevExpress.XtraEditors.SimpleButton
    ''' <summary>
    ''' One FolderBrowserDialog field sits beside six export-location buttons. A dialog instance
    ''' keeps its SelectedPath between showings until code resets it.
    ''' </summary>
    Friend WithEvents FBDExportLocation As FolderBrowserDialog
    ''' <summary>
    ''' Each date format button sits beside its section's own controls; since the buttons are
    ''' separate WithEvents fields, one handler can serve all of them by listing every field in its
    ''' Handles clause and using sender to tell them apart.
    ''' </summary>
    Friend WithEvents BtnDetailsDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnSummaryDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnPivotDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnChartDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnFRDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LblBody As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' A LabelControl's Text changes only when it is assigned or bound, so each file preview label
    ''' is only as current as the last time code wrote it after the name, folder or date inputs
    ''' changed.
    ''' </summary>
    Friend WithEvents LblDetailsFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblSummaryFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblPivotFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblChartFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblFinishedReportFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblSubject As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSubject As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' TxtBody is a Friend WithEvents field, while TxtMailBody at the end of the class is a
    ''' separate Private field of the same MemoEdit type; text set on one never appears in the
    ''' other, so code touching the mail body has to name the right one of the two.
    ''' </summary>
    Friend WithEvents TxtBody As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' A MemoEdit holds multi-line text; Text returns the whole script with its line breaks, and
    ''' Lines returns it split into an array of lines.
    ''' </summary>
    Friend WithEvents TxtPowerShellText As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' The enable check and the script box are separate controls, so script text can be kept while
    ''' the check is off, and turning the check on does not by itself confirm that any script text
    ''' is present.
    ''' </summary>
    Friend WithEvents ChkEnablePowerShellPostProcess As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents TxtCommandText As DevExpress.XtraEditors.MemoEdit
    ''' <summary>
    ''' The PowerShell check ends in PostProcess and this one in PostProcessing, so a search or
    ''' Handles clause must use each name exactly as declared.
    ''' </summary>
    Friend WithEvents ChkEnableCommandPostProcessing As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' A DevExpress PopupMenu needs a BarManager as its Manager before it can be shown. Its items
    ''' are BarItems owned by that manager.
    ''' </summary>
    Friend WithEvents PMCommand As DevExpress.XtraBars.PopupMenu
    ''' <summary>
    ''' The designer adds the four BarDockControl fields whenever a BarManager is placed on a form.
    ''' Removing them separately from BarManager1 leaves the manager without its docking areas.
    ''' </summary>
    Friend WithEvents BarManager1 As DevExpress.XtraBars.BarManager
    Friend WithEvents barDockControlTop As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Friend WithEvents barDockControlRight As DevExpress.XtraBars.BarDockControl
    ''' <summary>
    ''' Numbered BarSubItem fields 1, 2, 3, 4, 6 and 7 are each followed by the format submenus of
    ''' one section; a BarSubItem opens the items in its ItemLinks as a nested menu, and an item
    ''' shows up there only when a link to it is added.
    ''' </summary>
    Friend WithEvents BarSubItem1 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents DetailsPDFMenu As DevExpress.XtraBars.BarSubItem
    ''' <summary>
    ''' The first details PDF item is named FullPath where the other formats use FullName; code that
    ''' looks items up by name or builds names from a pattern has to allow for that.
    ''' </summary>
    Friend WithEvents BtnDetailsPDFFullPath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsXLSFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' BtnDetailsHTMLMenu starts with Btn yet is a BarSubItem like the other format menus, so its
    ''' prefix does not mean it is a clickable item.
    ''' </summary>
    Friend WithEvents BtnDetailsHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsRTFFilePath As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The RTF file name item is spelled BtnDetailsRTFLFileName and must be referred to by that
    ''' exact name.
    ''' </summary>
    Friend WithEvents BtnDetailsRTFLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents DetailsTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BtnDetailsTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnDetailsTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BarSubItem2 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents SummaryImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem3 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotXLSMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents PivotImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem4 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartPDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartXLSXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartHTMLMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartMHTMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartRTFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartDOCXMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartCSVMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartTextMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents ChartImageMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents BarSubItem6 As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugePDFMenu As DevExpress.XtraBars.BarSubItem
    Friend WithEvents GaugeXLSXMenu As DevExpress.XtraBars.BarSubItem
    ''' <summary>
    ''' A BarButtonItem raises ItemClick on its own, and the BarManager also raises its ItemClick
    ''' for every item with e.Item naming the one clicked, so one handler can serve many of these
    ''' FullName, FilePath and FileName items instead of one handler per field.
    ''' </summary>
    Friend WithEvents BtnChartTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartImageFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnChartTextFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The finished report items come in triples per format, FullName, FilePath and FileName,
    ''' declared in the same format order as the finished report tabs.
    ''' </summary>
    Friend WithEvents BtnFRPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRPDFFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' This XLSX item is named FullPath, unlike the FullName of its neighbours, and has to be
    ''' referred to by that exact name.
    ''' </summary>
    Friend WithEvents BtnFRXLSXFullPath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnFRImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' Gauge items are declared with DOCX, CSV, HTML and Image before PDF; declaration order does
    ''' not set their order in a menu, which follows the order of ItemLinks.
    ''' </summary>
    Friend WithEvents BtnGaugeDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' The pivot CSV triple is declared among the gauge items; its position in the field list has
    ''' no bearing on which submenu it belongs to.
    ''' </summary>
    Friend WithEvents BtnPivotCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugePDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeMHTFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnGaugeTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotPDFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotXLSFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotHTMLFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnPivotMHTFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryRTFFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryDOCXFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryCSVFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryTextFileName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnSummaryImageFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' TxtCC and TxtMailTo are single TextEdit boxes, so several addresses typed into one arrive as
    ''' one string and need splitting by whatever reads them.
    ''' </summary>
    Friend WithEvents TxtCC As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblCC As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtMailTo As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LblTo As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' The combined export page has its own file name, folder, date and preview controls, plus
    ''' LstControls; none of them are shared with the per-section pages, so combined settings are
    ''' kept apart from each section's.
    ''' </summary>
    Friend WithEvents WizardPageCombinedExport As DevExpress.XtraWizard.WizardPage
    ''' <summary>
    ''' The items in this CheckedListBoxControl each carry their own checked state. Nothing in this
    ''' declaration ties them to the controls on the other pages.
    ''' </summary>
    Friend WithEvents LstControls As DevExpress.XtraEditors.CheckedListBoxControl
    Friend WithEvents LblCombinedFilePreview As DevExpress.XtraEditors.LabelControl
    Friend WithEvents BtnCombinedDateFormat As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BtnCombinedExportLocation As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl25 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedDateFormat As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkCombinedAddDateAfter As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkCombinedAddDateBefore As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl26 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedExportLocation As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl27 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtCombinedFileName As DevExpress.XtraEditors.TextEdit
    ''' <summary>
    ''' ChkCombinedExport is a separate switch from the per-section export checks such as
    ''' ChkExportSummary; each CheckEdit keeps its own Checked value.
    ''' </summary>
    Friend WithEvents ChkCombinedExport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents BarSubItem7 As DevExpress.XtraBars.BarSubItem
    ''' <summary>
    ''' The combined page gets its own FullName, FilePath and FileName triple, declared after
    ''' BarSubItem7 and named like the per-section items.
    ''' </summary>
    Friend WithEvents BtnCombinedExportFullName As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFilePath As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCombinedExportFileName As DevExpress.XtraBars.BarButtonItem
    ''' <summary>
    ''' ChkAttachFile, ChkEmbedFinishedReport and ChkIncludeInJobEmail are independent CheckEdit
    ''' fields, so any combination of them can be on at the same time.
    ''' </summary>
    Friend WithEvents ChkAttachFile As DevExpress.XtraEditors.CheckEdit
    ''' <summary>
    ''' The reserved-word button and popup menu come in one pair for the body and one for the
    ''' subject; a PopupMenu opens with ShowPopup at a screen point, such as Control.MousePosition,
    ''' and its entries come from its ItemLinks.
    ''' </summary>
    Friend WithEvents BtnAddReservedWordBody As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordBody As DevExpress.XtraBars.PopupMenu
    Friend WithEvents BtnAddReservedWordSubject As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents PMReservedWordSubject As DevExpress.XtraBars.PopupMenu
    ''' <summary>
    ''' Each file-name section has its own invalid-characters label. On Windows a file name cannot
    ''' contain \ / : * ? " &lt; &gt; | or control characters, and Path.GetInvalidFileNameChars
    ''' returns such characters, while the file name boxes themselves accept any text.
    ''' </summary>
    Friend WithEvents LblInvalidCharsDetails As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsSummary As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsPivot As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsChart As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LblInvalidCharsFinishedReport As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' An SvgImageCollection holds SVG images that controls reference by index or by name;
    ''' inserting or removing an image shifts later indexes, which changes any image chosen by
    ''' index.
    ''' </summary>
    Friend WithEvents SVGParametersImageCollection As DevExpress.Utils.SvgImageCollection
    Friend WithEvents ChkEmbedFinishedReport As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Each section pairs its date format box with a date value box. A TextEdit holds text, so a
    ''' date taken from it has to be parsed; DateTime.Parse throws FormatException on text it cannot
    ''' read, while TryParse returns False.
    ''' </summary>
    Friend WithEvents TxtDetailsDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtSummaryDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl20 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtPivotDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl21 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtChartDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl28 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents TxtFinishedReportDateValue As DevExpress.XtraEditors.TextEdit
    Friend WithEvents ChkExportDataStorage As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents ChkIncludeInJobEmail As DevExpress.XtraEditors.CheckEdit

    ''' <summary>
    ''' EditJob is a plain public field, so assigning it raises no event. It starts as False.
    ''' </summary>
    Public EditJob As Boolean
    ''' <summary>
    ''' ASJob holds Nothing until a caller or the form assigns it. It has no initializer here.
    ''' </summary>
    Public ASJob As SchedulerExecution
    ''' <summary>
    ''' Dim at class level declares a Private field. As a Point structure, pt starts at (0, 0) and
    ''' is never Nothing.
    ''' </summary>
    Dim pt As Point
    ''' <summary>
    ''' This list has no initializer, so it is Nothing until assigned. Reading it earlier throws a
    ''' NullReferenceException.
    ''' </summary>
    Private WizardPageInfoCollection As List(Of WizardPageInfo)
    ''' <summary>
    ''' This field, like pt, mouseDownList and canDrag, outlives a single method call, so a value
    ''' stored here by one event handler is still present for the next and for every other method of
    ''' the form until code writes it again.
    ''' </summary>
    Private mouseDownControl As ViewInfo
    ''' <summary>
    ''' Like WizardPageInfoCollection, this list is Nothing until code assigns a new list.
    ''' </summary>
    Private mouseDownList As List(Of Control)
    ''' <summary>
    ''' canDrag starts as False.
    ''' </summary>
    Private canDrag As Boolean
    ''' <summary>
    ''' Dim at class level makes IsLoad Private. It starts as False.
    ''' </summary>
    Dim IsLoad As Boolean
    ''' <summary>
    ''' isNew starts as False. VB names are case-insensitive, so no other member or local in this
    ''' class can differ from it only by case.
    ''' </summary>
    Private isNew As Boolean
    ''' <summary>
    ''' TxtMailBody is declared with Dim and without WithEvents, so it is Private and no Handles
    ''' clause can bind to it. Its events need AddHandler, and the field is Nothing until code
    ''' assigns a control.
    ''' </summary>
    Dim TxtMailBody As DevExpress.XtraEditors.MemoEdit

End Class
End Namespace
