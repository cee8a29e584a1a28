' Shows a three-button Yes/No/Cancel prompt and reports which button closed it. The caller sets
' YesNoType, which becomes the window caption on Load, and reads Response once the form has
' closed. On Load the form picks an icon by product name, scales the message font, and then calls
' LayoutDialog. LayoutDialog measures the message and button texts and places the label, icon and
' buttons. It then sizes the window to fit them. Option Compare Text makes every string comparison
' here case-insensitive, including the product-name Select Case.
Option Compare Text

Public Class VDMYesNoCancel
    ''' <summary>
    ''' Only the three button handlers set this, so closing the form any other way leaves it as an
    ''' empty string.
    ''' </summary>
    Public Response As String = ""
    ''' <summary>
    ''' Copied into the caption during Load, so it must be set before the form is shown.
    ''' </summary>
    Public YesNoType As String = ""
    ''' <summary>
    ''' These are base pixel sizes at scale 1, and LayoutDialog multiplies each one by
    ''' GlobalVars.heightscale.
    ''' </summary>
    Private Const DialogPaddingLeft As Integer = 18
    Private Const DialogPaddingTop As Integer = 26
    Private Const DialogPaddingRight As Integer = 18
    Private Const DialogPaddingBottom As Integer = 18
    Private Const IconToMessageGap As Integer = 12
    Private Const MessageToButtonsGap As Integer = 12
    Private Const ButtonSpacing As Integer = 12
    Private Const ButtonTextPadding As Integer = 28
    Private Const MinMessageWidth As Integer = 240
    Private Const MaxMessageWidth As Integer = 920
    Private Const IconDisplaySize As Integer = 42

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        Response = "No"
        Me.Close()
    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        Response = "Yes"
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Response = "Cancel"
        Me.Close()
    End Sub
    Private Sub VDMYesNoCancel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Select Case Application.ProductName
            Case "Elreria Reports™"
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
        Text = YesNoType
        ' Yes gets the initial focus when the form opens.
        btnYes.Select()
        LabelControl1.Appearance.FontSizeDelta = 0
        LabelControl1.Appearance.FontSizeDelta = GlobalVars.GetFontSizeDelta(CDbl(GlobalVars.heightscale), False)
        ' Layout runs last so that every text measurement uses the already scaled label font.
        LayoutDialog()
    End Sub

    Private Sub LayoutDialog()
        ' A zero or negative heightscale falls back to 1, so sizes never collapse. At 1.5, for
        ' example, padTop becomes 39 and iconSize becomes 63.
        Dim scaleFactor As Double = If(GlobalVars.heightscale > 0, GlobalVars.heightscale, 1.0)
        Dim padLeft As Integer = CInt(DialogPaddingLeft * scaleFactor)
        Dim padTop As Integer = CInt(DialogPaddingTop * scaleFactor)
        Dim padRight As Integer = CInt(DialogPaddingRight * scaleFactor)
        Dim padBottom As Integer = CInt(DialogPaddingBottom * scaleFactor)
        Dim iconTextGap As Integer = CInt(IconToMessageGap * scaleFactor)
        Dim textButtonsGap As Integer = CInt(MessageToButtonsGap * scaleFactor)
        Dim buttonGap As Integer = CInt(ButtonSpacing * scaleFactor)
        Dim buttonPadding As Integer = CInt(ButtonTextPadding * scaleFactor)
        Dim iconSize As Integer = CInt(IconDisplaySize * scaleFactor)

        Dim iconTarget As New Drawing.Size(iconSize, iconSize)

        Dim messageMinWidth As Integer = CInt(MinMessageWidth * scaleFactor)
        Dim messageMaxWidth As Integer = CInt(MaxMessageWidth * scaleFactor)

        ' Auto-size is off and wrapping is on, so the label keeps the width assigned below and
        ' grows downward in lines.
        LabelControl1.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        LabelControl1.Appearance.Options.UseTextOptions = True
        LabelControl1.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap

        PictureEdit1.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        PictureEdit1.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom

        Dim labelFont As Drawing.Font = LabelControl1.Font
        Dim buttonFont As Drawing.Font = btnYes.Font
        Dim messageText As String = If(LabelControl1.Text, String.Empty)

        ' All three buttons share the tallest height and the widest width, taken from either the
        ' current width or the text width plus padding. Three 75px buttons with a 12px gap give a
        ' 249px row.
        Dim availableButtonHeight = {btnYes.Height, btnNo.Height, btnCancel.Height}.Max
        Dim yesTextWidth = TextRenderer.MeasureText(btnYes.Text, buttonFont).Width + buttonPadding
        Dim noTextWidth = TextRenderer.MeasureText(btnNo.Text, buttonFont).Width + buttonPadding
        Dim cancelTextWidth = TextRenderer.MeasureText(btnCancel.Text, buttonFont).Width + buttonPadding
        Dim maxButtonWidth = {btnYes.Width, yesTextWidth, btnNo.Width, noTextWidth, btnCancel.Width, cancelTextWidth}.Max
        Dim buttonRowWidth = (maxButtonWidth * 3) + (buttonGap * 2)

        Dim screenBounds As Rectangle = Screen.FromControl(Me).WorkingArea
        ' Takes the smaller of 85% of the working area and the full layout at maximum message
        ' width, but never less than the width the button row needs. It then subtracts the
        ' padding, icon and gap. At scale 1 on a 1920px screen this gives min(1632, 1010) = 1010,
        ' and 1010 - 90 = 920.
        Dim maxFormWidthForMessage = Math.Max(Math.Min(CInt(screenBounds.Width * 0.85),
                                                       padLeft + iconTarget.Width + iconTextGap +
                                                       messageMaxWidth + padRight),
                                              buttonRowWidth + padLeft + iconTarget.Width + iconTextGap + padRight) -
                                     padLeft - iconTarget.Width - iconTextGap - padRight

        Dim maxLabelWidth As Integer = Math.Min(messageMaxWidth, maxFormWidthForMessage)
        ' Clamps the width into the range from the scaled minimum to the scaled maximum.
        maxLabelWidth = Math.Max(messageMinWidth, maxLabelWidth)

        ' The unwrapped width decides whether a short message can use a label narrower than the
        ' maximum. The huge bound keeps the measurement from being clipped.
        Dim messageSingleLine As Drawing.Size =
            TextRenderer.MeasureText(messageText,
                                     labelFont,
                                     New Drawing.Size(536870911, 536870911),
                                     TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding)

        ' Adds 4px of slack. A 100px message still gets the 240px minimum at scale 1.
        Dim labelWidth As Integer = Math.Max(messageMinWidth, Math.Min(maxLabelWidth, messageSingleLine.Width + 4))
        labelWidth = Math.Max(labelWidth, buttonRowWidth)

        ' The cap only applies when the computed budget is positive.
        If maxFormWidthForMessage > 0 Then
            labelWidth = Math.Min(labelWidth, maxFormWidthForMessage)
        End If

        Dim targetLabelWidth As Integer = Math.Max(labelWidth, buttonRowWidth)

        ' The height is measured with word wrapping at the final label width.
        Dim messageMeasured As Drawing.Size =
            TextRenderer.MeasureText(messageText,
                                     labelFont,
                                     New Drawing.Size(targetLabelWidth, 536870911),
                                     TextFormatFlags.WordBreak Or TextFormatFlags.NoPadding)

        ' The label never shrinks below its designer height.
        Dim labelHeight As Integer = Math.Max(LabelControl1.Height, messageMeasured.Height + 4)
        LabelControl1.Location = New Drawing.Point(padLeft + iconTarget.Width + iconTextGap, padTop)
        LabelControl1.Size = New Drawing.Size(targetLabelWidth, labelHeight)

        ' Centers the icon against the label but never lifts it above padTop. With labelHeight 100
        ' and icon 42, the top is 26 + 29 = 55.
        Dim pictureTop As Integer = padTop + Math.Max(0, (labelHeight - iconTarget.Height) \ 2)
        PictureEdit1.Location = New Drawing.Point(padLeft, pictureTop)
        PictureEdit1.Size = iconTarget

        btnYes.Size = New Drawing.Size(maxButtonWidth, availableButtonHeight)
        btnNo.Size = New Drawing.Size(maxButtonWidth, availableButtonHeight)
        btnCancel.Size = New Drawing.Size(maxButtonWidth, availableButtonHeight)

        ' Clearing the anchors stops the buttons from moving or stretching when ClientSize changes
        ' below.
        btnYes.Anchor = AnchorStyles.None
        btnNo.Anchor = AnchorStyles.None
        btnCancel.Anchor = AnchorStyles.None

        Dim clientWidth As Integer = padLeft + iconTarget.Width + iconTextGap + targetLabelWidth + padRight
        Dim buttonTop As Integer = Math.Max(LabelControl1.Bottom, PictureEdit1.Bottom) + textButtonsGap
        ' Centers the row under the label. Because the label is at least as wide as the row, the
        ' row starts no further left than the label.
        Dim buttonRowLeft As Integer = CInt((LabelControl1.Left + LabelControl1.Width / 2) - (buttonRowWidth / 2))

        btnYes.Location = New Drawing.Point(buttonRowLeft, buttonTop)
        btnNo.Location = New Drawing.Point(btnYes.Right + buttonGap, buttonTop)
        btnCancel.Location = New Drawing.Point(btnNo.Right + buttonGap, buttonTop)

        Dim clientHeight = buttonTop + availableButtonHeight + padBottom

        Me.ClientSize = New Drawing.Size(clientWidth, clientHeight)
        ' Locks the current outer size as the minimum, so the user cannot shrink the window below
        ' this layout.
        Me.MinimumSize = Me.Size
    End Sub

End Class
