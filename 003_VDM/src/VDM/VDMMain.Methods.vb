' Adds members to the main ribbon form: ribbon editors for the data warehouse connections and
' tables, email panel controls, an overlay progress indicator and setup for the SQL rich-edit box.
' The progress helpers work as a pair: ShowProgressPanel returns a handle that must later be
' passed to CloseProgressPanel to remove the overlay. InitializeRichedit configures
' txtSQLAdvancedDetails so that it behaves as a plain, line-numbered SQL editor rather than a word
' processor.
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraSplashScreen

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Each BarEditItem on the ribbon is paired with a repository editor: a combo box for choosing
    ''' a connection and a text edit for the table name, one pair for details and one for summary.
    ''' </summary>
    Friend WithEvents EditItemDataWarehouseDetailsConnection As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CmbDatawarehouseDetailsConnection As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents EditItemDatawarehouseDetailsTable As DevExpress.XtraBars.BarEditItem
    Friend WithEvents TxtDatawarehouseDetailsTable As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents EditItemDatawarehouseSummaryConnection As DevExpress.XtraBars.BarEditItem
    Friend WithEvents CmbDatawarehouseSummaryConnection As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents EditItemDatawarehouseSummaryTable As DevExpress.XtraBars.BarEditItem
    Friend WithEvents TxtDatawarehouseSummaryTable As DevExpress.XtraEditors.Repository.RepositoryItemTextEdit
    Friend WithEvents SvgImageCollection1 As DevExpress.Utils.SvgImageCollection
    Friend WithEvents XtraScrollableControl1 As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents XtraScrollableControl2 As DevExpress.XtraEditors.XtraScrollableControl
    Friend WithEvents PanelControl14 As DevExpress.XtraEditors.PanelControl
    ''' <summary>
    ''' Controls for the email panel, including the sender and recipient labels and the button that
    ''' sends a test email.
    ''' </summary>
    Friend WithEvents lblEmailDesc As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnSendTestEmail As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl66 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl65 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblFrom As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl64 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl59 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblRecipient As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl57 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents RbnPageGroupMasterEmail As DevExpress.XtraBars.Ribbon.RibbonPageGroup
    Friend WithEvents RepositoryItemCheckEdit3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents RepositoryItemComboBox3 As DevExpress.XtraEditors.Repository.RepositoryItemComboBox
    Friend WithEvents BtnJobEmail As DevExpress.XtraBars.BarButtonItem

    ''' <summary>
    ''' Covers this form with an overlay. The returned handle is the only way to close that overlay,
    ''' so the caller must keep it until the work ends.
    ''' </summary>
    Private Function ShowProgressPanel() As IOverlaySplashScreenHandle
        Dim handle As IOverlaySplashScreenHandle = SplashScreenManager.ShowOverlayForm(Me)
        Return handle
    End Function

    ''' <summary>
    ''' A Nothing handle is ignored, so this can be called even when no overlay was shown.
    ''' </summary>
    Private Sub CloseProgressPanel(ByVal handle As IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then SplashScreenManager.CloseOverlayForm(handle)
    End Sub

    ''' <summary>
    ''' If any step throws, the exception is caught here, so the settings after that step are not
    ''' applied and the caller is not told.
    ''' </summary>
    Public Sub InitializeRichedit()
        Try

            txtSQLAdvancedDetails.ActiveViewType = RichEditViewType.Simple
            ' Swaps in a custom syntax highlighter bound to this control's document, replacing the
            ' control's default highlight service.
            Dim provider = txtSQLAdvancedDetails.ReplaceService(Of ISyntaxHighlightService)(New CustomSyntaxHighlightService(txtSQLAdvancedDetails.Document, "")) ' incooprate your provider.

            ' A page 9999 inches wide keeps long SQL lines from wrapping.
            txtSQLAdvancedDetails.Document.Sections(0).Page.Width = Units.InchesToDocumentsF(9999.0F)

            txtSQLAdvancedDetails.Document.DefaultCharacterProperties.FontName = AT("-26441")
            ' The 80-unit left padding leaves room for the line numbers. It is set on both the
            ' Simple and Draft views so the gutter remains if the view changes.
            txtSQLAdvancedDetails.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            txtSQLAdvancedDetails.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)

            txtSQLAdvancedDetails.Document.Sections(0).LineNumbering.RestartType = LineNumberingRestart.Continuous
            txtSQLAdvancedDetails.Document.Sections(0).LineNumbering.Start = 1
            txtSQLAdvancedDetails.Document.Sections(0).LineNumbering.CountBy = 1
            txtSQLAdvancedDetails.Document.Sections(0).LineNumbering.Distance = 0.1F

            ' Hiding these features removes paragraph, list, link, comment and bookmark
            ' formatting, so the content stays plain text. Inline pictures are disabled rather
            ' than hidden.
            txtSQLAdvancedDetails.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            txtSQLAdvancedDetails.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled

        Catch ex As Exception

        End Try
    End Sub

    Private Sub DoNothing()
    End Sub

End Class
End Namespace
