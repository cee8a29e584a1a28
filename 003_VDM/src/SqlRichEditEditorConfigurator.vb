' Sets up a DevExpress RichEditControl as a plain-text SQL editor. It uses the simple view, a
' Consolas font and a page too wide to wrap, with optional line numbers and matching left padding
' and optional syntax highlighting. Clipboard and document features are limited to plain text.
' ConfigureSqlFilterEditor reuses ConfigureSqlEditor with filter mode on and line numbers off.
Imports DevExpress.Office.Utils
Imports DevExpress.Portable
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Services

Friend NotInheritable Class SqlRichEditEditorConfigurator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing editor is ignored. Highlighting replaces the editor's ISyntaxHighlightService with
    ''' a CustomSyntaxHighlightService built from the document, highlightedWord and filterMode.
    ''' </summary>
    Public Shared Sub ConfigureSqlEditor(editor As RichEditControl, Optional highlightedWord As String = "", Optional filterMode As Boolean = False, Optional showLineNumbers As Boolean = True, Optional enableSyntaxHighlight As Boolean = True)
        If editor Is Nothing Then Return

        editor.ActiveViewType = RichEditViewType.Simple
        If enableSyntaxHighlight Then
            editor.ReplaceService(Of ISyntaxHighlightService)(New CustomSyntaxHighlightService(editor.Document, highlightedWord, filterMode))
        End If
        editor.SpellChecker = Nothing
        ' A 9999-inch page keeps long SQL lines from breaking at the page edge; word wrap is also
        ' turned off below.
        editor.Document.Sections(0).Page.Width = Units.InchesToDocumentsF(9999.0F)
        editor.Document.DefaultCharacterProperties.FontName = "Consolas"
        ' 80 units of left padding leave room for the line numbers; without them, 8 is used.
        Dim linePadding = If(showLineNumbers, 80, 8)
        editor.Views.SimpleView.Padding = New PortablePadding(linePadding, 4, 0, 0)
        editor.Views.DraftView.Padding = New PortablePadding(linePadding, 4, 0, 0)
        SetSqlEditorWordWrap(editor, False)
        editor.Views.SimpleView.AllowDisplayLineNumbers = showLineNumbers
        editor.Views.DraftView.AllowDisplayLineNumbers = showLineNumbers
        If showLineNumbers Then
            ' Numbers every line continuously, starting at 1.
            editor.Document.Sections(0).LineNumbering.RestartType = LineNumberingRestart.Continuous
            editor.Document.Sections(0).LineNumbering.Start = 1
            editor.Document.Sections(0).LineNumbering.CountBy = 1
            editor.Document.Sections(0).LineNumbering.Distance = 0.1F
        End If
        ConfigurePlainTextCapabilities(editor)
    End Sub

    Public Shared Sub ConfigureSqlFilterEditor(editor As RichEditControl)
        ConfigureSqlEditor(editor, "", True, False, True)
    End Sub

    Public Shared Sub SetSqlEditorWordWrap(editor As RichEditControl, enabled As Boolean)
        If editor Is Nothing Then Return
        editor.Views.SimpleView.WordWrap = enabled
    End Sub

    ''' <summary>
    ''' The clipboard accepts only plain text. Lists, links, comments, bookmarks and paragraph
    ''' formatting are hidden, and inline pictures are disabled.
    ''' </summary>
    Private Shared Sub ConfigurePlainTextCapabilities(editor As RichEditControl)
        editor.Options.ClipboardFormats.Html = RichEditClipboardMode.Disabled
        editor.Options.ClipboardFormats.Rtf = RichEditClipboardMode.Disabled
        editor.Options.ClipboardFormats.PlainText = RichEditClipboardMode.Enabled
        editor.Options.ClipboardFormats.AllowImage = False
        editor.Options.ClipboardFormats.AllowMetafile = False
        editor.Options.DocumentCapabilities.ParagraphFormatting = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Hyperlinks = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Numbering.Bulleted = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Numbering.Simple = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Numbering.MultiLevel = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Comments = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.Bookmarks = DocumentCapability.Hidden
        editor.Options.DocumentCapabilities.InlinePictures = DocumentCapability.Disabled
    End Sub

End Class
