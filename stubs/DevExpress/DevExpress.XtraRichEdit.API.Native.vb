' Stands in for DevExpress XtraRichEdit.API.Native: the document model over a RichEditControl's RichTextBox text.
Imports System.Text.RegularExpressions

Namespace DevExpress.XtraRichEdit.API.Native

    ''' <summary>A character offset into the document text, line ends counting as one character.</summary>
    Public Class DocumentPosition
        Private ReadOnly value As Integer
        Public Sub New(value As Integer)
            Me.value = value
        End Sub
        Public Function ToInt() As Integer
            Return value
        End Function
        Public Overrides Function ToString() As String
            Return value.ToString()
        End Function
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim p = TryCast(obj, DocumentPosition)
            Return p IsNot Nothing AndAlso p.value = value
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return value
        End Function
        Public Shared Operator <(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value < b.value
        End Operator
        Public Shared Operator >(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value > b.value
        End Operator
        Public Shared Operator <=(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value <= b.value
        End Operator
        Public Shared Operator >=(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value >= b.value
        End Operator
        Public Shared Operator =(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value = b.value
        End Operator
        Public Shared Operator <>(a As DocumentPosition, b As DocumentPosition) As Boolean
            Return a.value <> b.value
        End Operator
    End Class

    Public Class DocumentRange
        Public Sub New(start As Integer, length As Integer)
            Me.Start = New DocumentPosition(start)
            Me.Length = length
            [End] = New DocumentPosition(start + length)
        End Sub
        Public ReadOnly Property Start As DocumentPosition
        Public ReadOnly Property [End] As DocumentPosition
        Public ReadOnly Property Length As Integer
        ''' <summary>The control the range lies in, when it is known.</summary>
        Friend Property Owner As RichEditControl

        ''' <summary>The range's character formatting.</summary>
        Public ReadOnly Property CharacterProperties As CharacterProperties
            Get
                Return New CharacterProperties(Me)
            End Get
        End Property
    End Class

    Public Enum SearchOptions
        None = 0
        CaseSensitive = 1
        WholeWord = 2
    End Enum

    Public Enum LineNumberingRestart
        NewPage
        NewSection
        Continuous
    End Enum

    Public Enum ParagraphAlignment
        Left
        Right
        Center
        Justify
    End Enum

    Public Class SubDocument
        Friend ReadOnly Owner As RichEditControl
        Friend UpdateLevel As Integer

        Friend Sub New(owner As RichEditControl)
            Me.Owner = owner
        End Sub

        Private ReadOnly Property Plain As String
            Get
                Return Owner.PlainText
            End Get
        End Property

        Public ReadOnly Property Range As DocumentRange
            Get
                Return New DocumentRange(0, Plain.Length)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As ParagraphCollection
            Get
                Return New ParagraphCollection(Plain, Owner)
            End Get
        End Property

        Public Function CreatePosition(start As Integer) As DocumentPosition
            Return New DocumentPosition(Math.Max(0, Math.Min(start, Plain.Length)))
        End Function

        Public Function CreateRange(start As Integer, length As Integer) As DocumentRange
            Dim n = Plain.Length
            start = Math.Max(0, Math.Min(start, n))
            Return New DocumentRange(start, Math.Max(0, Math.Min(length, n - start)))
        End Function

        Public Function CreateRange(start As DocumentPosition, length As Integer) As DocumentRange
            Return CreateRange(start.ToInt(), length)
        End Function

        Public Function GetText(range As DocumentRange) As String
            If range Is Nothing Then Return ""
            Dim r = CreateRange(range.Start.ToInt(), range.Length)
            Return Plain.Substring(r.Start.ToInt(), r.Length).Replace(vbLf, vbCrLf)
        End Function

        Public Function InsertText(pos As DocumentPosition, text As String) As DocumentRange
            Dim at = CreatePosition(pos.ToInt()).ToInt()
            Dim s = If(text, "").Replace(vbCrLf, vbLf)
            Owner.Select(at, 0)
            Owner.SelectedText = s
            Owner.Select(at + s.Length, 0)
            Return New DocumentRange(at, s.Length)
        End Function

        Public Function AppendText(text As String) As DocumentRange
            Dim at = Plain.Length
            Owner.AppendText(If(text, "").Replace(vbCrLf, vbLf))
            Return New DocumentRange(at, Plain.Length - at)
        End Function

        Public Sub Replace(range As DocumentRange, text As String)
            Dim r = CreateRange(range.Start.ToInt(), range.Length)
            Dim s = If(text, "").Replace(vbCrLf, vbLf)
            If r.Start.ToInt() = 0 AndAlso r.Length = Plain.Length Then
                Owner.Text = s
            Else
                Owner.Select(r.Start.ToInt(), r.Length)
                Owner.SelectedText = s
            End If
            Owner.Select(r.Start.ToInt() + s.Length, 0)
        End Sub

        Public Function FindAll(text As String, options As SearchOptions) As DocumentRange()
            If String.IsNullOrEmpty(text) Then Return New DocumentRange() {}
            Dim pattern = Regex.Escape(text.Replace(vbCrLf, vbLf))
            If (options And SearchOptions.WholeWord) <> 0 Then pattern = "\b" & pattern & "\b"
            Dim ro = If((options And SearchOptions.CaseSensitive) <> 0, RegexOptions.None, RegexOptions.IgnoreCase)
            Return Regex.Matches(Plain, pattern, ro).Cast(Of Match)().Select(Function(m) New DocumentRange(m.Index, m.Length)).ToArray()
        End Function

        Public Function StartSearch(regex As Regex, range As DocumentRange) As IRegexSearchResult
            Return New RegexSearchResult(Me, regex, CreateRange(range.Start.ToInt(), range.Length))
        End Function

        Public Sub BeginUpdate()
            UpdateLevel += 1
        End Sub

        Public Sub EndUpdate()
            If UpdateLevel > 0 Then UpdateLevel -= 1
            If UpdateLevel = 0 Then Owner.ForceSyntaxHighlight()
        End Sub

        ''' <summary>Colours each token's characters, keeping the caret and selection where they were.</summary>
        Public Sub ApplySyntaxHighlight(tokens As List(Of SyntaxHighlightToken))
            Dim selStart = Owner.SelectionStart, selLength = Owner.SelectionLength
            Dim n = Plain.Length
            For Each t In tokens
                If t.Start >= n OrElse t.Length <= 0 Then Continue For
                Owner.Select(t.Start, Math.Min(t.Length, n - t.Start))
                If t.Settings?.ForeColor IsNot Nothing Then Owner.SelectionColor = t.Settings.ForeColor.Value
                If t.Settings?.BackColor IsNot Nothing Then Owner.SelectionBackColor = t.Settings.BackColor.Value
            Next
            Owner.Select(selStart, selLength)
        End Sub
    End Class

    Public Class Document
        Inherits SubDocument

        Friend Sub New(owner As RichEditControl)
            MyBase.New(owner)
            Sections = New List(Of Section) From {New Section()}
        End Sub

        Public ReadOnly Property Sections As List(Of Section)
        Public ReadOnly Property DefaultCharacterProperties As New CharacterProperties(Me)
        Public ReadOnly Property DefaultParagraphProperties As New ParagraphProperties(Me)

        Public Sub Delete(range As DocumentRange)
            Replace(range, "")
        End Sub

        ' The HTML's text is appended; the RichTextBox keeps no HTML formatting.
        ''' <summary>Sets the font the whole text is shown in; Nothing leaves it as it is.</summary>
        Public Sub SetDefaultCharacterProperties(font As Font)
            If font Is Nothing Then Return
            Owner.Font = font
            Owner.SelectAll()
            Owner.SelectionFont = font
            Owner.Select(0, 0)
        End Sub

        Public Function AppendHtmlText(html As String) As DocumentRange
            Dim s = System.Text.RegularExpressions.Regex.Replace(If(html, ""), "<br\s*/?>|</p>|</div>|</li>|</h\d>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return AppendText(Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")))
        End Function

        Public Property Text As String
            Get
                Return Owner.Text
            End Get
            Set(value As String)
                Owner.Text = value
            End Set
        End Property

        Public Property CaretPosition As DocumentPosition
            Get
                Return New DocumentPosition(Owner.SelectionStart + Owner.SelectionLength)
            End Get
            Set(value As DocumentPosition)
                Owner.Select(CreatePosition(value.ToInt()).ToInt(), 0)
            End Set
        End Property

        Public ReadOnly Property Selection As DocumentRange
            Get
                Return New DocumentRange(Owner.SelectionStart, Owner.SelectionLength)
            End Get
        End Property
    End Class

    Public Class CharacterProperties
        Private ReadOnly doc As Document
        Private ReadOnly range As DocumentRange
        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub
        Friend Sub New(range As DocumentRange)
            Me.range = range
            Me.doc = range.Owner?.Document
        End Sub
        ''' <summary>Drops direct formatting: the range (or the whole text) takes the control's font and colours.</summary>
        Public Sub Reset()
            If doc Is Nothing Then Return
            Dim editor = doc.Owner
            Dim selStart = editor.SelectionStart, selLength = editor.SelectionLength
            If range Is Nothing Then editor.SelectAll() Else editor.Select(range.Start.ToInt(), range.Length)
            editor.SelectionFont = editor.Font
            editor.SelectionColor = editor.ForeColor
            editor.SelectionBackColor = editor.BackColor
            editor.Select(selStart, selLength)
        End Sub
        ''' <summary>
        ''' Both the getter and the setter use the whole control's background colour, and
        ''' Color.Transparent is ignored. The DevExpress property sets the background (highlighting)
        ''' of only this range's characters.
        ''' </summary>
        Public Property BackColor As Color
            Get
                Return doc.Owner.BackColor
            End Get
            Set(value As Color)
                If value <> Color.Transparent Then doc.Owner.BackColor = value
            End Set
        End Property
        ''' <summary>
        ''' Setting a font name here replaces the whole control's font, keeping its size and style,
        ''' even when these properties came from a range. In DevExpress, a range's properties format
        ''' only that range's characters.
        ''' </summary>
        Public Property FontName As String
            Get
                Return doc.Owner.Font.Name
            End Get
            Set(value As String)
                doc.Owner.Font = New Font(value, doc.Owner.Font.Size, doc.Owner.Font.Style)
            End Set
        End Property
    End Class

    Public Class ParagraphProperties
        Private ReadOnly doc As Document
        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub
        ''' <summary>
        ''' The RichTextBox has no justified alignment, so Justify is set and read as Left. The
        ''' setter applies to all of the text and moves the caret to the start. DevExpress keeps
        ''' Justify and does not move the caret.
        ''' </summary>
        Public Property Alignment As ParagraphAlignment
            Get
                Return If(doc.Owner.SelectionAlignment = HorizontalAlignment.Center, ParagraphAlignment.Center, If(doc.Owner.SelectionAlignment = HorizontalAlignment.Right, ParagraphAlignment.Right, ParagraphAlignment.Left))
            End Get
            Set(value As ParagraphAlignment)
                doc.Owner.SelectAll()
                doc.Owner.SelectionAlignment = If(value = ParagraphAlignment.Center, HorizontalAlignment.Center, If(value = ParagraphAlignment.Right, HorizontalAlignment.Right, HorizontalAlignment.Left))
                doc.Owner.Select(0, 0)
            End Set
        End Property
    End Class

    Public Class Section
        Public ReadOnly Property Page As New SectionPage
        Public ReadOnly Property LineNumbering As New SectionLineNumbering
    End Class

    Public Class SectionPage
        ''' <summary>
        ''' Page width and the line-numbering values below are only stored. This stub does not lay
        ''' out pages or draw line numbers, whereas DevExpress applies them to the section's layout.
        ''' </summary>
        Public Property Width As Single
    End Class

    Public Class SectionLineNumbering
        Public Property RestartType As LineNumberingRestart
        Public Property Start As Integer
        Public Property CountBy As Integer
        Public Property Distance As Single
    End Class

    Public Class Paragraph
        Friend Sub New(range As DocumentRange)
            Me.Range = range
        End Sub
        Public ReadOnly Property Range As DocumentRange
    End Class

    ''' <summary>The document's paragraphs: the text between line ends.</summary>
    Public Class ParagraphCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Paragraph)

        Friend Sub New(text As String, Optional owner As RichEditControl = Nothing)
            MyBase.New(Split(text, owner))
        End Sub

        Private Shared Function Split(text As String, owner As RichEditControl) As IList(Of Paragraph)
            Dim list As New List(Of Paragraph)
            Dim start = 0
            For Each line In text.Split(ChrW(10))
                list.Add(New Paragraph(New DocumentRange(start, line.Length) With {.Owner = owner}))
                start += line.Length + 1
            Next
            Return list
        End Function

        Public Function [Get](pos As DocumentPosition) As Paragraph
            Dim p = pos.ToInt()
            Return Items.LastOrDefault(Function(x) x.Range.Start.ToInt() <= p)
        End Function
    End Class

    Public Interface IRegexSearchResult
        ReadOnly Property CurrentResult As DocumentRange
        Function FindNext() As Boolean
        Sub Replace(text As String)
    End Interface

    Friend Class RegexSearchResult
        Implements IRegexSearchResult
        Private ReadOnly doc As SubDocument
        Private ReadOnly matches As List(Of Match)
        Private ReadOnly offset As Integer
        Private index As Integer = -1

        ''' <summary>
        ''' All matches are found once, on the text as it is when the search starts. After a Replace
        ''' with text of a different length, later CurrentResult ranges are not shifted. A
        ''' DevExpress search continues in the edited document.
        ''' </summary>
        Friend Sub New(doc As SubDocument, regex As Regex, range As DocumentRange)
            Me.doc = doc
            offset = range.Start.ToInt()
            Dim text = doc.GetText(range).Replace(vbCrLf, vbLf)
            matches = regex.Matches(text).Cast(Of Match)().ToList()
        End Sub

        Public ReadOnly Property CurrentResult As DocumentRange Implements IRegexSearchResult.CurrentResult
            Get
                If index < 0 OrElse index >= matches.Count Then Return Nothing
                Return New DocumentRange(offset + matches(index).Index, matches(index).Length)
            End Get
        End Property

        Public Function FindNext() As Boolean Implements IRegexSearchResult.FindNext
            index += 1
            Return index < matches.Count
        End Function

        Public Sub Replace(text As String) Implements IRegexSearchResult.Replace
            Dim r = CurrentResult
            If r IsNot Nothing Then doc.Replace(r, text)
        End Sub
    End Class

    Public Class SyntaxHighlightProperties
        Public Property ForeColor As Color?
        Public Property BackColor As Color?
    End Class

    Public Class SyntaxHighlightToken
        Public Sub New(start As Integer, length As Integer, settings As SyntaxHighlightProperties)
            Me.Start = start
            Me.Length = length
            Me.Settings = settings
        End Sub
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Length As Integer
        Public ReadOnly Property [End] As Integer
            Get
                Return Start + Length
            End Get
        End Property
        Public ReadOnly Property Settings As SyntaxHighlightProperties
    End Class

End Namespace
