' Colors SQL text in a RichEdit document. The constructor turns the skin-dependent palette into
' one formatting object per token kind. Execute walks the document paragraph by paragraph and
' tokenizes each one with SqlSyntaxTokenizer, carrying tokenizer state across paragraphs. It then
' passes ApplySyntaxHighlight a Start-sorted, non-overlapping token list in which every gap is
' filled with default formatting. The filter subclass only switches filterMode on and passes an
' empty word.
Imports DevExpress.XtraRichEdit.Services
Imports DevExpress.XtraRichEdit.API.Native

''' <summary>
''' SQL syntax highlight service for the RichEdit enhanced query editor.
''' Token kinds (VdmToken, Parameter, FunctionName) let the adaptive
''' SqlEditorColorPalette style them according to the active skin (dark/light).
''' </summary>
Public Class CustomSyntaxHighlightService
    Implements ISyntaxHighlightService

    ''' <summary>
    ''' The document is both the text source and the highlight target; the word and filter flag are
    ''' passed to the tokenizer unchanged on every pass.
    ''' </summary>
    Private ReadOnly document As DevExpress.XtraRichEdit.API.Native.Document
    Private ReadOnly highlightedWord As String
    Private ReadOnly filterMode As Boolean

    ' ---------- Pre-computed formatting ----------
    Private ReadOnly defaultSettings As SyntaxHighlightProperties
    Private ReadOnly keywordSettings As SyntaxHighlightProperties
    Private ReadOnly dataTypeSettings As SyntaxHighlightProperties
    Private ReadOnly functionSettings As SyntaxHighlightProperties
    Private ReadOnly operatorSettings As SyntaxHighlightProperties
    Private ReadOnly numberSettings As SyntaxHighlightProperties
    Private ReadOnly stringSettings As SyntaxHighlightProperties
    Private ReadOnly identifierSettings As SyntaxHighlightProperties
    Private ReadOnly commentSettings As SyntaxHighlightProperties
    Private ReadOnly parameterSettings As SyntaxHighlightProperties
    Private ReadOnly vdmTokenSettings As SyntaxHighlightProperties

    Public Sub New(document As DevExpress.XtraRichEdit.API.Native.Document, Optional word As String = "", Optional filterMode As Boolean = False)
        Me.document = document
        Me.highlightedWord = word
        Me.filterMode = filterMode

        ' The palette is read only once here, so an instance keeps the colors of the skin that was
        ' active when it was constructed.
        Dim palette = SqlEditorColorPalette.Create()

        defaultSettings = CreateProperties(palette.DefaultText)
        keywordSettings = CreateProperties(palette.Keyword)
        dataTypeSettings = CreateProperties(palette.DataType)
        functionSettings = CreateProperties(palette.FunctionName)
        operatorSettings = CreateProperties(palette.OperatorText)
        numberSettings = CreateProperties(palette.NumberText)
        stringSettings = CreateProperties(palette.StringText)
        identifierSettings = CreateProperties(palette.Identifier)
        commentSettings = CreateProperties(palette.CommentText)
        parameterSettings = CreateProperties(palette.Parameter)
        vdmTokenSettings = CreateProperties(palette.VdmToken)
    End Sub

    Public Sub Execute() Implements ISyntaxHighlightService.Execute
        ' Exceptions from parsing or applying are swallowed, so a failed pass leaves no error for
        ' the caller.
        Try
            Dim segments = ParseTokens()
            document.ApplySyntaxHighlight(segments)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A forced run does the same full reparse of the whole document.
    ''' </summary>
    Public Sub ForceExecute() Implements ISyntaxHighlightService.ForceExecute
        Execute()
    End Sub

    ' ------------------------------------------------------------------
    '  Token parsing
    ' ------------------------------------------------------------------
    Private Function ParseTokens() As List(Of SyntaxHighlightToken)
        Dim segments As New List(Of SyntaxHighlightToken)()

        ' The document end position serves as the text length; a negative value is clamped to 0,
        ' and an empty document yields an empty list.
        Dim totalLength As Integer = Math.Max(0, document.Range.End.ToInt())
        If totalLength = 0 Then Return segments

        Dim lastIndex As Integer = 0
        ' The Access flag is read once per pass and applies to every paragraph.
        Dim accessDb As Boolean = SafeIsAccess()

        ' Persistent tokenizer state — survives paragraph boundaries so
        ' multi-line block comments and string literals are tokenized
        ' correctly.
        Dim tokenizerState As SqlTokenizerState = SqlTokenizerState.Normal

        For Each para As Paragraph In DirectCast(document, SubDocument).Paragraphs
            Dim paraStart As Integer = para.Range.Start.ToInt()
            Dim paraLength As Integer = para.Range.Length

            ' Empty paragraphs and paragraphs starting at or past the document end produce no
            ' tokens.
            If paraLength <= 0 OrElse paraStart >= totalLength Then Continue For

            Dim paraText As String = document.GetText(para.Range)
            If String.IsNullOrEmpty(paraText) Then Continue For

            Dim tokens = SqlSyntaxTokenizer.Tokenize(paraText, tokenizerState, accessDb, highlightedWord, filterMode)

            For Each tk In tokens
                ' Tokens with no length or a negative start are dropped.
                If tk.Length <= 0 OrElse tk.Start < 0 Then Continue For

                Dim absStart As Integer = paraStart + tk.Start
                ' Skip any token whose start falls before lastIndex so that
                ' tokens never overlap.
                If absStart < lastIndex OrElse absStart >= totalLength Then Continue For

                ' This fills the gap before a token with default formatting; for example,
                ' lastIndex 10 and absStart 14 add a default segment at 10 with length 4.
                If absStart > lastIndex Then
                    segments.Add(New SyntaxHighlightToken(lastIndex, absStart - lastIndex, defaultSettings))
                End If

                ' Clamp to line boundary FIRST, then to document.
                ' ApplySyntaxHighlight requires tokens sorted by Start that do NOT overlap.
                ' Clamping to the line prevents a token from being stretched past the end of
                ' this paragraph into the next one.
                ' tk.Start is 0-based relative to the start of paraText,
                ' so available characters = paraLength - tk.Start.
                Dim maxInLine As Integer = Math.Max(0, paraLength - tk.Start)
                ' For example, paraLength 20, tk.Start 15 and tk.Length 8 give maxInLine 5, so
                ' finalLen is 5 and the token stops at the paragraph end.
                Dim finalLen As Integer = Math.Min(tk.Length, maxInLine)
                finalLen = Math.Min(finalLen, totalLength - absStart)
                If finalLen <= 0 Then Continue For

                segments.Add(New SyntaxHighlightToken(absStart, finalLen, ResolveProperties(tk.Kind)))
                ' Advancing past the emitted token makes any later token starting inside it get
                ' skipped above.
                lastIndex = absStart + finalLen
            Next
        Next

        ' The trailing default segment makes the segments cover the document up to its end.
        If lastIndex < totalLength Then
            segments.Add(New SyntaxHighlightToken(lastIndex, totalLength - lastIndex, defaultSettings))
        End If

        Return segments
    End Function

    ''' <summary>
    ''' Any kind not listed falls back to default formatting.
    ''' </summary>
    Private Function ResolveProperties(kind As SqlTokenKind) As SyntaxHighlightProperties
        Select Case kind
            Case SqlTokenKind.Keyword : Return keywordSettings
            Case SqlTokenKind.DataType : Return dataTypeSettings
            Case SqlTokenKind.[Function] : Return functionSettings
            Case SqlTokenKind.[Operator] : Return operatorSettings
            Case SqlTokenKind.Number : Return numberSettings
            Case SqlTokenKind.StringLiteral : Return stringSettings
            Case SqlTokenKind.Identifier : Return identifierSettings
            Case SqlTokenKind.Comment : Return commentSettings
            Case SqlTokenKind.Parameter : Return parameterSettings
            Case SqlTokenKind.VdmToken : Return vdmTokenSettings
            Case Else : Return defaultSettings
        End Select
    End Function

    ''' <summary>
    ''' Only the foreground color is set; the other highlight properties are left at their defaults.
    ''' </summary>
    Private Shared Function CreateProperties(foreColor As Color) As SyntaxHighlightProperties
        Return New SyntaxHighlightProperties() With {.ForeColor = foreColor}
    End Function

    ''' <summary>
    ''' Falls back to False when reading the connection setting throws.
    ''' </summary>
    Private Shared Function SafeIsAccess() As Boolean
        Try
            Return GlobalVars.AppConnections.IsAccess
        Catch
            Return False
        End Try
    End Function
End Class

''' <summary>
''' This variant always tokenizes in filter mode with no highlighted word.
''' </summary>
Public Class CustomSyntaxHighlightServiceFilter
    Inherits CustomSyntaxHighlightService

    Public Sub New(document As DevExpress.XtraRichEdit.API.Native.Document)
        MyBase.New(document, "", True)
    End Sub
End Class
