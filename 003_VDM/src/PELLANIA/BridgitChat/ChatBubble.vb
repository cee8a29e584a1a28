' Renders one chat message as a row: a bold role label on the left, a read-only rich-text panel
' showing the message's Markdown (converted to HTML by CommonMark), and a vertical action column
' on the right holding the copy buttons and any reference-link buttons. The constructor builds
' every child control once, and SetMessage later re-renders the text and resizes in place. Heights
' come from the rich edit layout pages. They are measured straight away and again when
' DocumentFormatted fires, and that handler removes itself after each run. Widths are re-fitted by
' RefreshBubbleLayout on each size change, which finds the label, panel and action column as the
' first direct child of each type, so each must stay first of its type.
Imports CommonMark
Imports DevExpress.Utils
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports System.ComponentModel
Imports System.Text
Imports System.Text.RegularExpressions

Namespace PELLANIA.BridgitChat
Public Class ChatBubble
    Inherits XtraUserControl

    Public Const ExtraWidth As Integer = 82
    Private rtfControl As RichEditControl
    Private message As String
    Private copyMessageLabel As SimpleButton
    Dim scaleFactor As Single = 1.0F
    Dim selectButtonSize As Integer = 24
    Dim selectIconSize As Integer = 11

    ''' <summary>
    ''' Field initializers run in declaration order, so scaleFactor and the base sizes are already
    ''' set here. At a scale of 1.0 this gives 24-pixel buttons, 11-pixel icons and 4-pixel image
    ''' padding, computed once per instance.
    ''' </summary>
    Dim buttonSize = CInt(selectButtonSize * scaleFactor)
    Dim iconSize = CInt(selectIconSize * scaleFactor)
    Dim imagePadding = CInt(4 * scaleFactor)

    Private headerActionPanel As FlowLayoutPanel

    ''' <summary>
    ''' AddReferenceLinkButtons reads only Url, using it for both the button tooltip and the link
    ''' target.
    ''' </summary>
    Public Class ReferenceLink
        Public Property Title As String
        Public Property Url As String
    End Class
    ''' <summary>
    ''' The message and type drive the content and the role label. bubbleWidth only sets the
    ''' starting panel width, which RefreshBubbleLayout then replaces with the width left between
    ''' the label and the action column.
    ''' </summary>
    Public Sub New(message As String, time As DateTime, type As BubbleType, bubbleWidth As Integer)
        InitializeComponent()
        Me.message = message

        InitializeChatBubble(message, type, bubbleWidth)
    End Sub
    Private Sub InitializeChatBubble(pMessage As String, pType As BubbleType, pBubbleWidth As Integer)
        Me.LookAndFeel.UseDefaultLookAndFeel = True
        Dim vSkin As DevExpress.Skins.Skin = DevExpress.Skins.CommonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)
        Dim vSkinTextColor = vSkin(DevExpress.Skins.CommonSkins.SkinGroupPanelLight)
        Dim vColor As Color = vSkinTextColor.Color.ForeColor
        vColor = vSkin.TranslateColor(vColor)
        Me.message = pMessage
        ' Clearing first removes any children already present, so the later lookups by type find
        ' only the controls built below.
        Me.Controls.Clear()
        Me.SuspendLayout()
        Me.BackColor = Color.Transparent
        Me.Padding = New Padding(0)
        Me.Margin = New Padding(0)
        Dim horizontalPadding As Integer = 10
        Dim verticalPadding As Integer = 10


        Dim headerPadding As Integer = 72
        Dim headerWidth As Integer = headerPadding
        Dim messageLabel As New LabelControl With {
            .Text = If(pType = BubbleType.User, "USER", "ASSISTANT"),
            .Font = New Font("Segoe UI", 9, FontStyle.Bold),
            .AutoSizeMode = LabelAutoSizeMode.Vertical,
            .Padding = New Padding(6),
            .AutoSize = True
        }

        messageLabel.Location = New Point(10, 10)

        ' Measure the width of the message text
        Dim textWidth As Integer = TextRenderer.MeasureText(messageLabel.Text, messageLabel.Font).Width


        Dim messagePanel As New PanelControl With {
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Padding = New Padding(6),
            .Width = pBubbleWidth,
            .Dock = DockStyle.None
        }

        If pType = BubbleType.User Then
            messagePanel.BackColor = Color.Transparent
        End If

        ' Create and configure the RichEditControl
        rtfControl = New RichEditControl With {
            .ActiveViewType = RichEditViewType.Simple,    ' Simple mode for word wrap
            .ReadOnly = True,
            .ShowCaretInReadOnly = False,                ' No cursor line
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .Font = New Font("Segoe UI", 10),
            .Width = messagePanel.Width - messagePanel.Padding.Left - messagePanel.Padding.Right,
            .Location = New Point(0, 0),                 ' Keep it tight at message
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top,
            .TabStop = False,
            .Enabled = False
        }

        ' Adjust the RichEditControl colors to the current skin
        rtfControl.ActiveView.AdjustColorsToSkins = True
        ' Both scrollbars are hidden because the control is sized to its full content height
        ' instead of scrolling.
        rtfControl.Options.HorizontalScrollbar.Visibility = RichEditScrollbarVisibility.Hidden
        rtfControl.Options.VerticalScrollbar.Visibility = RichEditScrollbarVisibility.Hidden
        ' A transparent default background lets the panel and skin colours show behind the text.
        rtfControl.Document.DefaultCharacterProperties.BackColor = Color.Transparent
        rtfControl.Document.DefaultParagraphProperties.Alignment = ParagraphAlignment.Left

        ' Set the message content
        SetMessagePlain_MarkDown(rtfControl, pMessage)

        ' Force layout calculation
        AddHandler rtfControl.DocumentLayout.DocumentFormatted, AddressOf Me.OnRtfControlDocumentFormatted

        ' Use DoEvents to process 
        Application.DoEvents()
        ' Resize rtfControl to match its content
        Dim rtfControlHeight = GetContentHeight(rtfControl)
        ' This first measure may read an incomplete layout. The DocumentFormatted handler
        ' registered above measures again once formatting finishes and corrects the height.
        rtfControl.Height = rtfControlHeight

        ' Resize messagePanel height
        messagePanel.Height = rtfControl.Height + messagePanel.Padding.Vertical + 4


        ' Add rtfControl to messagePanel
        messagePanel.Controls.Add(rtfControl)
        ' The panel starts 10 pixels right of the label and 2 pixels above it, at y = 8, and
        ' RefreshBubbleLayout repeats this same placement.
        messagePanel.Location = New Point(messageLabel.Right + horizontalPadding, messageLabel.Top - 2)

        ' Add controls to the bubble
        Me.Controls.Add(messageLabel)
        Me.Controls.Add(messagePanel)

        messageLabel.BringToFront()


        ' === Add Header Panel ===
        Dim actionPanelRight As Integer = 0

        ' Flow panel for buttons vertically
        Dim actionPanel As New FlowLayoutPanel With {
    .FlowDirection = FlowDirection.TopDown,
    .WrapContents = False,
    .BackColor = Color.Transparent,
    .Width = headerPadding,
    .AutoSize = True,
    .AutoSizeMode = AutoSizeMode.GrowOnly,
    .Anchor = AnchorStyles.Top ' don't anchor Right to avoid layout jump
}

    ' The copy buttons sit side by side in this row. The row is nested inside the top-down action
    ' column, so reference-link buttons added later stack beneath it, and it is never a direct
    ' child matched by the FlowLayoutPanel lookups.
    Dim headerButtonPanel As New FlowLayoutPanel With {
    .FlowDirection = FlowDirection.LeftToRight,
    .WrapContents = False,
    .BackColor = Color.Transparent,
    .Width = headerPadding,
    .AutoSize = True,
    .AutoSizeMode = AutoSizeMode.GrowOnly
}


        ' Copy Message Button with SVG icon
        Dim copyThought As New SimpleButton With {
    .ToolTip = "Copy Message",
    .Width = buttonSize,               ' Total clickable button size
    .Height = buttonSize,
    .Padding = New Padding(imagePadding),                    ' Padding controls spacing around icon
    .Margin = New Padding(0),
    .AllowFocus = False
}

        With copyThought
            .ImageOptions.SvgImage = ButtonImages(0)
            .ImageOptions.Location = ImageLocation.MiddleCenter
            .ImageOptions.SvgImageSize = New Size(iconSize, iconSize) ' Actual icon size
            AddHandler .Click, AddressOf OnMessageToClipboard
        End With

        Me.copyMessageLabel = New SimpleButton With {
    .ToolTip = "Copy Thoughts / References",
    .Width = buttonSize,               ' Total clickable button size
    .Height = buttonSize,
    .Padding = New Padding(imagePadding),                    ' Padding controls spacing around icon
    .Margin = New Padding(0),
    .AllowFocus = False
}

        With copyMessageLabel
            .ImageOptions.SvgImage = ButtonImages(2)
            .ImageOptions.SvgImageSize = New Size(iconSize, iconSize)
            .ImageOptions.Location = ImageLocation.MiddleCenter
            ' Shown only when the message yields thoughts or references text. SetMessage evaluates
            ' this again for new text.
            .Visible = (Not String.IsNullOrWhiteSpace(ExtractThoughtsProcessout(message)))
            AddHandler .Click, AddressOf OnThoughtsProcessoutClick
        End With

        ' Add buttons
        headerButtonPanel.Controls.Add(copyThought)
        headerButtonPanel.Controls.Add(copyMessageLabel)

        ' Add buttons to actionPanel
        actionPanel.Controls.Add(headerButtonPanel)

        ' Position actionPanel to the right of messagePanel
        actionPanel.Location = New Point(messagePanel.Right + horizontalPadding, messagePanel.Top)

        ' Add to the user control
        Me.Controls.Add(actionPanel)
        actionPanel.BringToFront()


        ' Get maximum right bounds (resize handled automatically below)
        actionPanelRight = actionPanel.Right

        ' Bubble height accounts for messageLabel or messagePanel
        Me.Height = Math.Max(messageLabel.Bottom, messagePanel.Bottom) + 10

        ' Final total width = from left edge to furthest right component
        Dim messageRight = Math.Max(messagePanel.Right, actionPanelRight)

        ' Once parented, the bubble spans the parent's client width. Otherwise it is just wide
        ' enough to reach the rightmost of the panel and the action column, plus 10 pixels.
        Me.Width = If(Me.Parent IsNot Nothing, Me.Parent.ClientSize.Width, messageRight + horizontalPadding)

        Me.ResumeLayout()
        ' Runs after ResumeLayout so that the panel width is fitted to the final bubble width and
        ' the action column is moved up against it.
        RefreshBubbleLayout()
    End Sub

    ''' <summary>
    ''' Collects thoughts and references text from three sources in order: &lt;thoughts&gt; tag
    ''' contents, Markdown blockquote lines, and, only when both are empty, the whole message. It
    ''' returns an empty string when nothing qualifies, which hides the thoughts button and triggers
    ''' the notice on click.
    ''' </summary>
    Private Shared Function ExtractThoughtsProcessout(message As String) As String
        Dim matches As New List(Of String)

        ' Custom <thoughts>...</thoughts> tag
        Dim thoughtsTagRegex As New Regex("<thoughts>(.*?)</thoughts>", RegexOptions.Singleline Or RegexOptions.Multiline)
        ' Singleline lets the lazy group span line breaks, so each tag pair becomes one entry even
        ' across several lines. Outer CR/LF characters are trimmed and inner ones kept. The
        ' message must not be Nothing, as Regex.Matches rejects a null input.
        For Each match As Match In thoughtsTagRegex.Matches(message)
            Dim value = match.Groups(1).Value.Trim(vbCrLf.ToCharArray)
            matches.Add(value)
        Next

        ' Markdown blockquotes (lines starting with >)
        Dim blockquoteRegex As New Regex("^>\s*(.+)$", RegexOptions.Multiline)
        For Each match As Match In blockquoteRegex.Matches(message)
            Dim raw = match.Groups(1).Value
            ' Strips every * and _ character, so "> **Step** one" yields "Step one". Blank results
            ' and text already captured are skipped.
            Dim cleaned = Regex.Replace(raw, "[*_]{1,2}", "", RegexOptions.Multiline).Trim(vbCrLf.ToCharArray)
            If Not String.IsNullOrWhiteSpace(cleaned) AndAlso Not matches.Contains(cleaned) Then
                matches.Add(cleaned)
            End If
        Next

        ' Only fallback if we didn’t capture anything at all
        If matches.Count = 0 Then
            Dim lines = message.Split(vbLf)
            Dim allLines = lines.Select(Function(l) l.TrimEnd(vbCr)).ToList()
            Dim titleLineCount = allLines.Where(Function(l) l.StartsWith(ChatThoughtsTitle) OrElse l.StartsWith(ChatThoughtsTitleSubProcessOut) OrElse l.StartsWith(ChatReferencesTitle) OrElse l.StartsWith(ChatReferencesTitleSubProcessOut) OrElse l.StartsWith(ChatSuggestionsTitle) OrElse l.StartsWith(ChatSuggestionsTitleSubProcessOut) OrElse l.StartsWith(ChatDataTitle) OrElse l.StartsWith(ChatDataTitleSubProcessOut)).Count()
            If titleLineCount < 2 Then
                Return "" ' Avoid returning truncated or misleading content
            Else
                Return String.Join(vbCrLf, allLines)
            End If
        End If

        ' Entries are separated by a blank line, with tag contents first and then quotes in
        ' message order.
        Return String.Join(vbCrLf & vbCrLf, matches) ' Combine multiple sources
    End Function

    ''' <summary>
    ''' Replaces the shown text after construction. The message is stored even when the rich edit
    ''' control is missing, so the thoughts button always works on the newest text. The
    ''' DocumentFormatted handler is attached again because it detaches itself after each run.
    ''' </summary>
    Public Sub SetMessage(ByVal message As String)
        Me.message = message
        If rtfControl Is Nothing Then Exit Sub
        SetMessagePlain_MarkDown(rtfControl, message)

        ' Ensure content is layouted
        AddHandler rtfControl.DocumentLayout.DocumentFormatted, AddressOf Me.OnRtfControlDocumentFormatted
        ' Lets queued messages, including layout work, run before the height is read. Other
        ' pending UI events can also run re-entrantly at this point.
        Application.DoEvents()

        ' Resize rtfControl
        Dim rtfControlHeight = GetContentHeight(rtfControl)
        rtfControl.Height = rtfControlHeight

        ' Resize messagePanel
        Dim messagePanel = Controls.OfType(Of PanelControl).FirstOrDefault()
        If messagePanel IsNot Nothing Then
            messagePanel.Height = rtfControl.Height + messagePanel.Padding.Vertical + 4
            ' Follows the panel bottom with a 60-pixel floor, instead of the constructor's larger
            ' of label and panel bottoms plus 10.
            Me.Height = Math.Max(messagePanel.Bottom, 60)
        End If
        ' Show toolbutton
        If copyMessageLabel IsNot Nothing Then
            copyMessageLabel.Visible = Not String.IsNullOrWhiteSpace(ExtractThoughtsProcessout(message))
            ' Button visibility may have changed, so the panel and action column are re-fitted.
            RefreshBubbleLayout()
        End If

        ' Trigger layout redraw
        Me.Refresh()
    End Sub

    ' Set Markdown message
    Private Sub SetMessagePlain_MarkDown(ByVal rtf As RichEditControl, ByVal message As String)
        ' Braces go through as they are: CommonMark gives "{" no meaning, and inside code spans
        ' and fenced blocks a "\{" escape would show its backslash.
        Dim markdown = If(message, String.Empty)
        Dim html = MarkdownRtfHelper.MarkdownToHtml(markdown)

        ' The wrapper div sets the base font family, size and text colour that the converted
        ' elements inherit.
        Dim styledHtml = "<div style='font-family:Segoe UI; font-size:10pt; color:#111;'>" & html & "</div>"


        ' Set HTML content to RichEditControl, it will be converted to Rich Text supported by the view element.
        With rtf.Document
            ' BeginUpdate and EndUpdate batch the delete and append into one change, and the
            ' Finally keeps them paired if the append throws. Deleting the whole range first makes
            ' each call replace the content rather than add to it.
            .BeginUpdate()
            Try
                .Delete(.Range)
                .AppendHtmlText(styledHtml)
            Finally
                .EndUpdate()
            End Try
        End With
    End Sub

    ' Compute the content height
    Private Function GetContentHeight(ByVal rtf As RichEditControl) As Integer
        Dim lines As String() = rtf.Document.Text.Split(ControlChars.Lf)
        Dim layout = rtf.DocumentLayout

        ' Without a layout the current height is kept, and with no pages a 40-pixel minimum is
        ' used. Otherwise the page heights are summed and 8 added, so pages of 60 and 40 pixels
        ' give 108; with the panel's 12 pixels of vertical padding plus 4, that makes a 124-pixel
        ' panel.
        If layout Is Nothing Then
            Return rtf.Height
        End If

        ' Calculate height of all pages
        Dim pageCount As Integer = layout.GetPageCount()
        If pageCount = 0 Then
            Return 40 ' Minimum height
        End If

        Dim totalHeight As Integer = 0
        For i As Integer = 0 To pageCount - 1
            Dim page As DevExpress.XtraRichEdit.API.Layout.LayoutPage = layout.GetPage(i)
            totalHeight += page.Bounds.Height
        Next

        Return totalHeight + 8 ' Add vertical padding
    End Function
    ' Public method to refresh layout
    Public Sub RefreshLayout()
        ' Same resize as the formatted handler, but it leaves 8 pixels below the content instead
        ' of 4. It does nothing until the rich edit control exists.
        If rtfControl IsNot Nothing Then
            ' Resize rtfControl
            rtfControl.Height = GetContentHeight(rtfControl)

            ' Resize messagePanel
            Dim messagePanel = Controls.OfType(Of PanelControl).FirstOrDefault()
            If messagePanel IsNot Nothing Then
                messagePanel.Height = rtfControl.Height + messagePanel.Padding.Vertical + 8
                Me.Height = Math.Max(messagePanel.Bottom, 60)
            End If

            Me.Refresh()
        End If
    End Sub

    ' Handler to update size after layout is complete
    Private Sub OnRtfControlDocumentFormatted(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The event may arrive on another thread, as the InvokeRequired check allows, so the
        ' resize is marshalled to the UI thread. With BeginInvoke it runs later, while the handler
        ' is removed at once below.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(Sub() DoOnRtfControlDocumentFormatted()))
        Else
            DoOnRtfControlDocumentFormatted()
        End If
        ' Removing the handler makes each registration fire once; SetMessage adds it again for the
        ' next text.
        RemoveHandler rtfControl.DocumentLayout.DocumentFormatted, AddressOf Me.OnRtfControlDocumentFormatted
    End Sub
    ''' <summary>
    ''' Recomputes heights only. Widths are left to RefreshBubbleLayout.
    ''' </summary>
    Private Sub DoOnRtfControlDocumentFormatted()
        ' Resize rtfControl
        rtfControl.Height = GetContentHeight(rtfControl)

        ' Resize messagePanel
        Dim messagePanel = Controls.OfType(Of PanelControl).FirstOrDefault()
        If messagePanel IsNot Nothing Then
            messagePanel.Height = rtfControl.Height + messagePanel.Padding.Vertical + 4
            Me.Height = Math.Max(messagePanel.Bottom, 60)
        End If

    End Sub

    Private Sub RefreshBubbleLayout()
        Dim messageLabel = Controls.OfType(Of LabelControl).FirstOrDefault()
        Dim messagePanel = Controls.OfType(Of PanelControl).FirstOrDefault()
        Dim actionPanel = Controls.OfType(Of FlowLayoutPanel).FirstOrDefault()

        ' The early return covers size changes raised before the label and panel have been added.
        If messageLabel Is Nothing OrElse messagePanel Is Nothing Then Return

        ' === Position message panel ===
        Dim horizontalPadding As Integer = 10
        messagePanel.Location = New Point(messageLabel.Right + horizontalPadding, messageLabel.Top - 2)

        Dim bubbleLeft = messagePanel.Left

        ' === Dynamically resize messagePanel width ===
        ' Limit width so that it doesn't overlap actionPanel or bubbleLeft goes off-screen
        Dim availableWidth = Me.Width - 10 ' 10px margin on right
        If actionPanel IsNot Nothing Then availableWidth -= (actionPanel.Width + 10)
        ' With a bubble 800 wide, a 72-wide action column and the panel starting at x 100, the
        ' limit is 800 - 10 - 82 - 100 = 608. A result of zero or less leaves the previous width
        ' unchanged.
        Dim maxPanelWidth = availableWidth - bubbleLeft

        If maxPanelWidth > 0 Then
            messagePanel.Width = maxPanelWidth
            ' Horizontal padding here is 12, the same left-plus-right subtraction used when the
            ' control was created.
            rtfControl.Width = messagePanel.Width - messagePanel.Padding.Horizontal
        End If

        ' === Position actionPanel to the right of messagePanel ===
        If actionPanel IsNot Nothing Then
            ' The action column follows the panel's new right edge, 10 pixels out, at the same
            ' top.
            actionPanel.Location = New Point(messagePanel.Right + 10, messagePanel.Top)
        End If
    End Sub
    ''' <summary>
    ''' Any resize, such as the bubble taking its parent's width, re-fits the panel and moves the
    ''' action column.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        RefreshBubbleLayout()
    End Sub

    ''' <summary>
    ''' Adds one link button per entry beneath the copy-button row in the action column. It does
    ''' nothing for Nothing or an empty list. Repeated calls append more buttons rather than
    ''' replacing earlier ones.
    ''' </summary>
    Public Sub AddReferenceLinkButtons(links As List(Of ReferenceLink))
        Dim actionPanel = Controls.OfType(Of FlowLayoutPanel).FirstOrDefault()
        If actionPanel Is Nothing OrElse links Is Nothing OrElse links.Count = 0 Then Return

        For Each link In links
            Dim refButton As New SimpleButton()
            With refButton
                .ImageOptions.SvgImage = ButtonImages(1)
                .ImageOptions.Location = ImageLocation.MiddleCenter
                .ImageOptions.SvgImageSize = New Size(iconSize, iconSize)
                .ToolTip = link.Url
                .Width = buttonSize               ' Total clickable button size
                .Height = buttonSize
                .Padding = New Padding(imagePadding)                    ' Padding controls spacing around icon
                .Margin = New Padding(2, 2, 2, 2)
                .AllowFocus = False
            End With

            ' Add Appearance for blue text and underline
            refButton.Appearance.Font = New Font("Segoe UI", 9, FontStyle.Underline)
            refButton.Appearance.ForeColor = Color.DarkBlue

            AddHandler refButton.Click, Sub()
                                            Try
                                                Dim linkUri As Uri = Nothing
                                                ' Only absolute http or https addresses are opened,
                                                ' through the shell's default handler. Anything else
                                                ' is ignored silently, and a failure to start is
                                                ' reported in a message box.
                                                If Not Uri.TryCreate(link.Url, UriKind.Absolute, linkUri) OrElse (linkUri.Scheme <> Uri.UriSchemeHttp AndAlso linkUri.Scheme <> Uri.UriSchemeHttps) Then Return
                                                Process.Start(New ProcessStartInfo With {
                                .FileName = linkUri.AbsoluteUri,
                                .UseShellExecute = True
                                })
                                            Catch ex As Exception
                                                MessageBox.Show("Failed to open link: " & ex.Message)
                                            End Try
                                        End Sub

            actionPanel.Controls.Add(refButton)
        Next
        ' The bubble grows to hold the action column, so the lowest link button is not clipped.
        Me.Height = Math.Max(Me.Height, actionPanel.Bottom + 10)


    End Sub

    ''' <summary>
    ''' The private constructor leaves the class as a holder for its shared conversion method.
    ''' </summary>
    Public NotInheritable Class MarkdownRtfHelper
        Private Sub New()
        End Sub

        Public Shared Function MarkdownToHtml(markdown As String) As String
            Dim text = If(markdown, String.Empty)
            ' A Nothing input was already mapped to an empty string, so the converter always
            ' receives text.
            Dim html As String = CommonMarkConverter.Convert(text)
            Return html
        End Function
    End Class

    Private Sub OnMessageToClipboard(sender As Object, e As EventArgs)
        ' Copies the rendered plain text of the rich edit control, not the raw Markdown source.
        System.Windows.Forms.Clipboard.SetText(rtfControl.Text)
    End Sub
    Private Sub OnThoughtsProcessoutClick(sender As Object, e As EventArgs)
        ' Extracted again from the stored message at click time, so it follows any SetMessage. The
        ' message box covers the case where nothing is found.
        Dim thoughtsMessage = ExtractThoughtsProcessout(message)
        If Not String.IsNullOrWhiteSpace(thoughtsMessage) Then
            System.Windows.Forms.Clipboard.SetText(thoughtsMessage)
        Else
            Dim dr As DialogResult = MessageBox.Show("No thoughts / references in current answer.")
        End If
    End Sub
End Class
End Namespace
