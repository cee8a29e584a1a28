' Stands in for DevExpress XtraRichEdit: RichEditControl keeps its text in a RichTextBox; options and views keep what they are given.
Imports System.ComponentModel
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Services

Namespace DevExpress.XtraRichEdit

    ''' <summary>
    ''' RichEditControl here is a RichTextBox whose own text serves Text, HtmlText, loading and
    ''' saving, position lookups and AutoCorrect. AutoCorrect lets handlers widen an AutoCorrectInfo
    ''' range backwards before the control replaces it. Options, views and editor repository items
    ''' only keep the values they are given.
    ''' </summary>
    Public Enum RichEditViewType
        Simple
        Draft
        PrintLayout
    End Enum

    Public Enum RichEditRulerVisibility
        Auto
        Visible
        Hidden
    End Enum

    Public Enum DocumentCapability
        [Default]
        Disabled
        Enabled
        Hidden
    End Enum

    Public Enum DocumentFormat
        Undefined
        PlainText
        Rtf
        Html
    End Enum

    ''' <summary>
    ''' Unlike DevExpress, where RichEditControl is not a RichTextBox, every RichTextBox member is
    ''' reachable here.
    ''' </summary>
    Public Class RichEditControl
        Inherits RichTextBox

        Private ReadOnly services As New Dictionary(Of Type, Object)
        Private highlighting As Boolean
        Private typedCaret As Integer = -1

        Public Sub New()
            Document = New Document(Me)
            Options = New RichEditControlOptions()
            Views = New RichEditViews(Me)
            AcceptsTab = True
        End Sub

        Public ReadOnly Property Document As Document
        Public ReadOnly Property Options As RichEditControlOptions
        Public ReadOnly Property Views As RichEditViews
        Public Property ActiveViewType As RichEditViewType = RichEditViewType.PrintLayout
        Public Property ShowCaretInReadOnly As Boolean = True
        Public ReadOnly Property DocumentLayout As New API.Layout.DocumentLayout(Me)

        ''' <summary>
        ''' The simple view is always returned, whatever ActiveViewType holds, unlike DevExpress,
        ''' which returns the view of the active type.
        ''' </summary>
        Public ReadOnly Property ActiveView As RichEditView
            Get
                Return Views.SimpleView
            End Get
        End Property
        Public Property SpellChecker As Object
        Public Property MenuManager As Object
        Public Event AutoCorrect As AutoCorrectEventHandler
        Public Event ContentChanged As EventHandler

        ''' <summary>Text with CR LF line ends; positions count each line end as one character.</summary>
        Public Overrides Property Text As String
            Get
                Return PlainText.Replace(vbLf, vbCrLf)
            End Get
            Set(value As String)
                MyBase.Text = If(value, "")
            End Set
        End Property

        <Bindable(True)>
        Public Property HtmlText As String
            Get
                ' Only the plain text goes out, encoded and with <br/> at line ends, so all
                ' character and paragraph formatting is dropped, unlike DevExpress's HTML export.
                Return "<html><body>" & Net.WebUtility.HtmlEncode(PlainText).Replace(vbLf, "<br/>") & "</body></html>"
            End Get
            Set(value As String)
                Dim s = System.Text.RegularExpressions.Regex.Replace(If(value, ""), "<br\s*/?>|</p>", vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                s = System.Text.RegularExpressions.Regex.Replace(s, "<[^>]*>", "")
                MyBase.Text = Net.WebUtility.HtmlDecode(s).Trim(ChrW(13), ChrW(10))
            End Set
        End Property

        Friend ReadOnly Property PlainText As String
            Get
                Return MyBase.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            End Get
        End Property

        Public ReadOnly Property DpiX As Single
            Get
                Using g = CreateGraphics()
                    Return g.DpiX
                End Using
            End Get
        End Property

        Public ReadOnly Property DpiY As Single
            Get
                Using g = CreateGraphics()
                    Return g.DpiY
                End Using
            End Get
        End Property

        Public Function ReplaceService(Of T As Class)(service As T) As T
            Dim old As Object = Nothing
            services.TryGetValue(GetType(T), old)
            services(GetType(T)) = service
            If TypeOf service Is ISyntaxHighlightService Then ForceSyntaxHighlight()
            Return TryCast(old, T)
        End Function

        Public Sub ForceSyntaxHighlight()
            Dim svc = TryCast(If(services.ContainsKey(GetType(ISyntaxHighlightService)), services(GetType(ISyntaxHighlightService)), Nothing), ISyntaxHighlightService)
            If svc Is Nothing OrElse highlighting Then Return
            highlighting = True
            Try
                svc.ForceExecute()
            Finally
                highlighting = False
            End Try
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            If typedCaret >= 0 Then Me.Select(typedCaret, 0) : typedCaret = -1
            If Not highlighting AndAlso Document.UpdateLevel = 0 Then ForceSyntaxHighlight()
            MyBase.OnTextChanged(e)
            RaiseEvent ContentChanged(Me, e)
        End Sub

        ''' <summary>Document units are 1/300 inch; the bounds are those of the character at the position.</summary>
        Public Function GetBoundsFromPosition(pos As DocumentPosition) As Rectangle
            Dim p = GetPositionFromCharIndex(Math.Min(pos.ToInt(), Math.Max(0, TextLength)))
            Dim h = Font.Height
            Return New Rectangle(CInt(p.X * 300 / DpiX), CInt(p.Y * 300 / DpiY), 1, CInt(h * 300 / DpiY))
        End Function

        ''' <summary>The point is in document units (1/300 inch) from the control's top left; the position is that of the character nearest to it.</summary>
        Public Function GetPositionFromPoint(clientPoint As Point) As DocumentPosition
            Return New DocumentPosition(GetCharIndexFromPosition(New Point(CInt(clientPoint.X * DpiX / 300), CInt(clientPoint.Y * DpiY / 300))))
        End Function

        Public Sub BeginUpdate()
            Document.BeginUpdate()
        End Sub

        ''' <summary>Writes the text to the stream as RTF (on one line, as a view file's notes are read back line by line and joined), HTML or plain text.</summary>
        Public Sub SaveDocument(stream As IO.Stream, format As DocumentFormat)
            Dim s = If(format = DocumentFormat.Rtf, Rtf, If(format = DocumentFormat.Html, HtmlText, Text))
            ' A line break that ends a control word becomes the space that ends it; the others carry nothing in RTF.
            If format = DocumentFormat.Rtf Then s = System.Text.RegularExpressions.Regex.Replace(System.Text.RegularExpressions.Regex.Replace(s, "(\\[a-zA-Z]+-?\d*)\r?\n", "$1 "), "\r?\n", "")
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(s)
            stream.Write(bytes, 0, bytes.Length)
        End Sub

        ''' <summary>Reads RTF, HTML or plain text from the stream, from its current position.</summary>
        Public Sub LoadDocument(stream As IO.Stream, format As DocumentFormat)
            Using reader As New IO.StreamReader(stream, System.Text.Encoding.UTF8, True, 4096, True)
                Dim s = reader.ReadToEnd()
                If format = DocumentFormat.Rtf OrElse (format = DocumentFormat.Undefined AndAlso s.StartsWith("{\rtf")) Then
                    ' The \par before the closing braces ends the last paragraph; Mono's reader would make it a line of its own.
                    Rtf = System.Text.RegularExpressions.Regex.Replace(s, "\\par(?![a-zA-Z])\s*(?=(\}\s*)+$)", "")
                ElseIf format = DocumentFormat.Html Then
                    HtmlText = s
                Else
                    Text = s
                End If
            End Using
        End Sub

        Public Sub EndUpdate()
            Document.EndUpdate()
        End Sub

        ''' <summary>A typed character goes in, then the AutoCorrect handlers see it; they may widen the range backwards and give a replacement.</summary>
        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If e.Handled OrElse Me.ReadOnly OrElse Char.IsControl(e.KeyChar) Then Return
            e.Handled = True
            ' Mono's RichTextBox can leave the caret before the character just put in (where colouring split the text);
            ' the caret goes after it before the text's handlers see it.
            typedCaret = SelectionStart + 1
            SelectedText = e.KeyChar.ToString()
            typedCaret = -1
            Dim caret = SelectionStart
            Dim args As New AutoCorrectEventArgs With {.AutoCorrectInfo = New AutoCorrectInfo(Me, caret)}
            RaiseEvent AutoCorrect(Me, args)
            Dim info = args.AutoCorrectInfo
            If info IsNot Nothing AndAlso info.ReplaceWith IsNot Nothing Then
                Document.Replace(Document.CreateRange(info.StartPosition, caret - info.StartPosition), info.ReplaceWith)
            End If
        End Sub
    End Class

    Public Delegate Sub AutoCorrectEventHandler(sender As Object, e As AutoCorrectEventArgs)

    Public Class AutoCorrectEventArgs
        Inherits EventArgs
        Public Property AutoCorrectInfo As AutoCorrectInfo
    End Class

    ''' <summary>The text just typed, ending at the caret; its start moves back one character at a time.</summary>
    Public Class AutoCorrectInfo
        Private ReadOnly editor As RichEditControl
        Private ReadOnly endPosition As Integer
        Friend StartPosition As Integer

        Friend Sub New(editor As RichEditControl, caret As Integer)
            Me.editor = editor
            endPosition = caret
            StartPosition = Math.Max(0, caret - 1)
        End Sub

        Public Property ReplaceWith As String

        Public ReadOnly Property Text As String
            Get
                Return editor.PlainText.Substring(StartPosition, endPosition - StartPosition)
            End Get
        End Property

        Public Function DecrementStartPosition() As Boolean
            If StartPosition <= 0 Then Return False
            StartPosition -= 1
            Return True
        End Function
    End Class

    Public Class RichEditControlOptions
        Public ReadOnly Property ClipboardFormats As New RichEditClipboardFormatsOptions
        Public ReadOnly Property DocumentCapabilities As New DocumentCapabilitiesOptions
        Public ReadOnly Property HorizontalRuler As New RulerOptions
        Public ReadOnly Property VerticalRuler As New RulerOptions
        Public ReadOnly Property DocumentSaveOptions As New DocumentSaveOptions
        Public ReadOnly Property HorizontalScrollbar As New ScrollbarOptions
        Public ReadOnly Property VerticalScrollbar As New ScrollbarOptions
    End Class

    Public Enum RichEditScrollbarVisibility
        Auto
        Visible
        Hidden
    End Enum

    Public Class ScrollbarOptions
        Public Property Visibility As RichEditScrollbarVisibility
    End Class

    Public Class RichEditClipboardFormatsOptions
        Public Property Html As DevExpress.Office.Utils.RichEditClipboardMode
        Public Property Rtf As DevExpress.Office.Utils.RichEditClipboardMode
        Public Property PlainText As DevExpress.Office.Utils.RichEditClipboardMode
        Public Property AllowImage As Boolean = True
        Public Property AllowMetafile As Boolean = True
    End Class

    Public Class DocumentCapabilitiesOptions
        Public Property ParagraphFormatting As DocumentCapability
        Public Property Hyperlinks As DocumentCapability
        Public Property Comments As DocumentCapability
        Public Property Bookmarks As DocumentCapability
        Public Property InlinePictures As DocumentCapability
        Public ReadOnly Property Numbering As New NumberingOptions
    End Class

    Public Class NumberingOptions
        Public Property Bulleted As DocumentCapability
        Public Property Simple As DocumentCapability
        Public Property MultiLevel As DocumentCapability
    End Class

    Public Class RulerOptions
        Public Property Visibility As RichEditRulerVisibility
    End Class

    Public Class DocumentSaveOptions
        Public Property CurrentFormat As DocumentFormat
    End Class

    Public Class RichEditViews
        Public ReadOnly Property SimpleView As RichEditView
        Public ReadOnly Property DraftView As RichEditView

        Friend Sub New(owner As RichEditControl)
            SimpleView = New RichEditView(owner)
            ' The draft view has no owner, so its WordWrap always reads True and setting it does
            ' nothing.
            DraftView = New RichEditView(Nothing)
        End Sub
    End Class

    Public Class RichEditView
        Private ReadOnly owner As RichEditControl
        Friend Sub New(owner As RichEditControl)
            Me.owner = owner
        End Sub
        Public Property Padding As DevExpress.Portable.PortablePadding
        Public Property AllowDisplayLineNumbers As Boolean
        Public Property AdjustColorsToSkins As Boolean
        Public Property WordWrap As Boolean
            Get
                Return owner Is Nothing OrElse owner.WordWrap
            End Get
            Set(value As Boolean)
                If owner IsNot Nothing Then owner.WordWrap = value
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraRichEdit.Services
    Public Interface ISyntaxHighlightService
        Sub Execute()
        Sub ForceExecute()
    End Interface
End Namespace

Namespace DevExpress.XtraRichEdit.Design
    Public Class RepositoryItemRichEditFontSizeEdit
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Public Property Control As RichEditControl
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit.Forms.Design
    Public Class RepositoryItemBorderLineStyle
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Public Property Control As RichEditControl
    End Class
    Public Class RepositoryItemBorderLineWeight
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Public Property Control As RichEditControl
    End Class
    Public Class RepositoryItemFloatingObjectOutlineWeight
        Inherits DevExpress.XtraEditors.Repository.RepositoryItemComboBox
        Public Property Control As RichEditControl
    End Class
End Namespace

' Stands in for DevExpress.XtraRichEdit.API.Layout: the text is laid out by the RichTextBox, one page tall.
Namespace DevExpress.XtraRichEdit.API.Layout
    Public Class DocumentLayout
        Private ReadOnly owner As RichEditControl
        Friend Sub New(owner As RichEditControl)
            Me.owner = owner
            AddHandler owner.TextChanged, Sub() RaiseEvent DocumentFormatted(owner, EventArgs.Empty)
        End Sub
        Public Event DocumentFormatted As EventHandler

        ''' <summary>
        ''' This always returns 1, unlike DevExpress, which counts the laid-out pages.
        ''' </summary>
        Public Function GetPageCount() As Integer
            Return 1
        End Function

        ' The page is as tall as the text: the bottom of the last character plus one line.
        Public Function GetPage(index As Integer) As LayoutPage
            Dim last = owner.GetPositionFromCharIndex(Math.Max(0, owner.TextLength - 1))
            Return New LayoutPage(New Rectangle(0, 0, owner.ClientSize.Width, last.Y + owner.Font.Height))
        End Function
    End Class

    Public Class LayoutPage
        Friend Sub New(bounds As Rectangle)
            Me.Bounds = bounds
        End Sub
        Public ReadOnly Property Bounds As Rectangle
    End Class
End Namespace
