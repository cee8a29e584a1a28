' Shows a SQL query and its summary, each in its own DevExpress rich-text editor set up as a
' plain-text code view. The caller sets QueryText and QuerySummaryText, then shows the form. On
' Load, InitializeRichedit configures both editors first, and only then is each string inserted.
' Both editors get identical settings: a custom syntax highlighter, a monospaced font, a left
' margin with line numbers, and most rich-text features switched off.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.Office.Utils

Namespace VDM
Public Class SQLStatement
    ''' <summary>
    ''' Read only once, in the Load handler, so it must be assigned before the form is shown; later
    ''' changes never reach the editor.
    ''' </summary>
    Public QueryText As String = ""
    Public QuerySummaryText As String = ""

    Private Sub SQLStatement_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        InitializeRichedit()
        ' The editors are configured before text goes in, so the inserted text is shown in Courier
        ' New with highlighting from the start. Inserting at the caret of an empty new document
        ' puts the text at its start.
        txtSQLStatement.Document.InsertText(txtSQLStatement.Document.CaretPosition, QueryText)

        Dim rangeTemp As DocumentRange = txtSQLStatementSummary.Document.InsertText(txtSQLStatementSummary.Document.CaretPosition, QuerySummaryText)
    End Sub

    Public Sub InitializeRichedit()
        Try
            ' Simple view lays text out as one flowing column with no page breaks, which suits
            ' code.
            txtSQLStatement.ActiveViewType = RichEditViewType.Simple

            ' A new CustomSyntaxHighlightService is bound to this editor's own document, so each
            ' editor gets a separate instance.
            txtSQLStatement.ReplaceService(Of DevExpress.XtraRichEdit.Services.ISyntaxHighlightService)(New CustomSyntaxHighlightService(txtSQLStatement.Document, ""))
            ' Gives the section a page 9999 inches wide, far wider than any screen.
            txtSQLStatement.Document.Sections(0).Page.Width = Units.InchesToDocumentsF(9999)
            txtSQLStatement.Document.DefaultCharacterProperties.FontName = "Courier New"
            ' The 80-unit left padding leaves a gutter for the line numbers set up below.
            txtSQLStatement.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            txtSQLStatement.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)

            ' Numbers every line (CountBy 1) from 1 without restarting, close to the text
            ' (Distance 0.1).
            txtSQLStatement.Document.Sections(0).LineNumbering.RestartType = LineNumberingRestart.Continuous
            txtSQLStatement.Document.Sections(0).LineNumbering.Start = 1
            txtSQLStatement.Document.Sections(0).LineNumbering.CountBy = 1
            txtSQLStatement.Document.Sections(0).LineNumbering.Distance = 0.1F


            ' Hidden removes these features from the editor's commands, so only plain text editing
            ' remains.
            txtSQLStatement.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            txtSQLStatement.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled


            ' The summary editor is set up exactly like the query editor above; any change to one
            ' block should be copied to the other.
            txtSQLStatementSummary.ActiveViewType = RichEditViewType.Simple

            Dim newService As DevExpress.XtraRichEdit.Services.ISyntaxHighlightService = txtSQLStatementSummary.ReplaceService(Of DevExpress.XtraRichEdit.Services.ISyntaxHighlightService)(New CustomSyntaxHighlightService(txtSQLStatementSummary.Document, ""))

            txtSQLStatementSummary.Document.Sections(0).Page.Width = Units.InchesToDocumentsF(9999)
            txtSQLStatementSummary.Document.DefaultCharacterProperties.FontName = "Courier New"
            txtSQLStatementSummary.Views.SimpleView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)
            txtSQLStatementSummary.Views.DraftView.Padding = New DevExpress.Portable.PortablePadding(80, 4, 0, 0)

            txtSQLStatementSummary.Document.Sections(0).LineNumbering.RestartType = LineNumberingRestart.Continuous
            txtSQLStatementSummary.Document.Sections(0).LineNumbering.Start = 1
            txtSQLStatementSummary.Document.Sections(0).LineNumbering.CountBy = 1
            txtSQLStatementSummary.Document.Sections(0).LineNumbering.Distance = 0.1F

            txtSQLStatementSummary.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
            txtSQLStatementSummary.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled
        Catch ex As Exception

        End Try

    End Sub

End Class
End Namespace
