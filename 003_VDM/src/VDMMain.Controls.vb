' Declares part of VDMMain's fields: ribbon, notes, grid-editor and bar items that raise events to
' the form, then privately held controls and plain state values.
Partial Class VDMMain

    ' Controls and state that VDMMain's code uses.
    Friend WithEvents RibbonControl As DevExpress.XtraBars.Ribbon.RibbonControl
    ''' <summary>
    ''' Because these fields are WithEvents, VDMMain's methods can handle their events with Handles
    ''' clauses. Assigning a new object to one of these fields moves those handlers to the new
    ''' object.
    ''' </summary>
    Friend WithEvents TxtNotes As DevExpress.XtraRichEdit.RichEditControl
    Friend WithEvents TxtSlideShowInterval As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    ''' <summary>
    ''' Repository items are editor settings that grids or bars use for in-place editing. They are
    ''' not controls placed directly on the form.
    ''' </summary>
    Friend WithEvents BtnRemoveMeasure As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents BtnRemoveColumnGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents BtnRemoveRowGroup As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit
    Friend WithEvents BtnExpandAllMDX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents BtnCollapseAllMDX As DevExpress.XtraBars.BarButtonItem
    Friend WithEvents bsSummary As System.Windows.Forms.BindingSource
    Friend WithEvents BarItemSlideshowInterval As DevExpress.XtraBars.BarEditItem

    ' Built in code (e-mail profile page, tables/fields dock, linking panel).
    Private emailProfileLayout As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' These fields lack WithEvents, so their events need AddHandler, not Handles. Each field stays
    ''' Nothing until code builds it.
    ''' </summary>
    Private emailProfileSmtpPortPanel As System.Windows.Forms.TableLayoutPanel
    Private emailProfilePasswordRowStyle As System.Windows.Forms.RowStyle
    Private emailProfileRecipients As DevExpress.XtraEditors.TokenEdit
    Private emailProfileSetupGroup As DevExpress.XtraEditors.GroupControl
    Private cmbEmailTransport As DevExpress.XtraEditors.ComboBoxEdit
    Private lblEmailTransport As DevExpress.XtraEditors.LabelControl
    Private lblGraphTenantId As DevExpress.XtraEditors.LabelControl
    Private lblGraphClientId As DevExpress.XtraEditors.LabelControl
    Private lblGraphClientSecret As DevExpress.XtraEditors.LabelControl
    Private tablesFieldsContentHost As System.Windows.Forms.UserControl
    Private tablesFieldsDockManager As DevExpress.XtraBars.Docking.DockManager
    Private btnAutoArrangeLinkingTables As DevExpress.XtraEditors.SimpleButton
    Private LoadingImage As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' The Boolean flags start False, the Integer at 0 and the Double at 0.0 until code assigns
    ''' them.
    ''' </summary>
    Private suppressWorkspaceSplitterRatioCapture As Boolean
    Private workspaceSplitterRefreshDepth As Integer
    Private linkingSplitterRatio As Double
    Private suppressLinkingFieldFilterChanged As Boolean
    Private parameterInitialSplitterApplied As Boolean
    Private parameterDescriptionSplitterApplied As Boolean
    Private parameterLibrarySplitterApplied As Boolean
    Private variableFilterLibrarySplitterApplied As Boolean
    Private CancelDisableAdvFilter As Boolean
    ''' <summary>
    ''' The field holds Nothing until a thread is assigned. A Thread object can be started only
    ''' once.
    ''' </summary>
    Private GroupBySpeedFilteringThread As System.Threading.Thread

End Class
