''' <summary>
''' Modal editor for a query string: the caller sets Query (and OriginalQuery) before showing the
''' form, Load configures the rich-edit box and fills it from Query, and after the form closes the
''' caller reads Query back. OK stores the edited plain text, while Cancel restores OriginalQuery.
''' </summary>
Public Class AIPromptForm
    Public Query As String = ""
    Public OriginalQuery As String = ""

    Public Sub InitializeRichedit()
        Try
            TxtDynamicQuery.ActiveViewType = DevExpress.XtraRichEdit.RichEditViewType.Simple
            ' A 9999-inch page is far wider than any query line, so lines are laid out without a
            ' right edge.
            TxtDynamicQuery.Document.Sections(0).Page.Width = DevExpress.Office.Utils.Units.InchesToDocumentsF(9999)
            TxtDynamicQuery.Document.DefaultCharacterProperties.FontName = "Courier New"
            ' The same 80-unit left padding is set for the Simple and Draft views, giving the
            ' margin space beside the text.
            TxtDynamicQuery.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            TxtDynamicQuery.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            ' Lines are numbered from 1 in steps of 1 and never restarted, so each line shows its
            ' own number.
            TxtDynamicQuery.Document.Sections(0).LineNumbering.RestartType = DevExpress.XtraRichEdit.API.Native.LineNumberingRestart.Continuous
            TxtDynamicQuery.Document.Sections(0).LineNumbering.Start = 1
            TxtDynamicQuery.Document.Sections(0).LineNumbering.CountBy = 1
            TxtDynamicQuery.Document.Sections(0).LineNumbering.Distance = 0.1F
            ' Hiding paragraph formatting, links, lists, comments and bookmarks, and disabling
            ' pictures, keeps the editor close to plain text.
            TxtDynamicQuery.Options.DocumentCapabilities.ParagraphFormatting = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Hyperlinks = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.Bulleted = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.Simple = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Numbering.MultiLevel = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Comments = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.Bookmarks = DevExpress.XtraRichEdit.DocumentCapability.Hidden
            TxtDynamicQuery.Options.DocumentCapabilities.InlinePictures = DevExpress.XtraRichEdit.DocumentCapability.Disabled
        Catch ex As System.Exception
        End Try
    End Sub

    Private Sub BtnOkay_Click(sender As Object, e As EventArgs) Handles BtnOkay.Click
        ' Text returns plain text, so any formatting is dropped.
        Query = TxtDynamicQuery.Text
        Close()
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' If the caller never set OriginalQuery, Cancel leaves Query empty.
        Query = OriginalQuery
        Close()
    End Sub

    Private Sub DynamicQuery_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Setup runs before the text is assigned, so the default font applies to the loaded query.
        InitializeRichedit()
        TxtDynamicQuery.Text = Query
    End Sub
End Class
