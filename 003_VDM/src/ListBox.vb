' Builds a vertical, scrollable list of DevExpress label rows from ItemCollection, one row per
' field object or per string value, and re-raises each row's mouse and drag events as the list's
' own events so the host can react to them. Every rebuild suspends layout, creates labels stacked
' downward by advancing y, then FinishItemsUpdate records the content height, resumes layout and
' stretches each label to the visible width. Mouse-wheel scrolling is computed by hand in
' row-sized steps and clamped to the content height. Both wheel and scrollbar movement raise
' listbox_Scrolling with the positive vertical offset. ListBox_Load wires the scroll handlers, and
' the color fields must be set before a rebuild because each label copies them when it is created.
Option Compare Text
Imports DevExpress
Imports DevExpress.XtraEditors

Public Class ListBox
    Inherits XtraScrollableControl
    ''' <summary>
    ''' Refers only to the most recently created row; DisposeItemControls sets it back to Nothing.
    ''' </summary>
    Public Label As XtraEditors.LabelControl
    ''' <summary>
    ''' Set to the Tag, which is the field name or value, of the row the mouse last entered.
    ''' </summary>
    Public ItemId As String
    ''' <summary>
    ''' Holds VDMField objects for both UpdateItems overloads and strings for UpdateVoVItems; the
    ''' cast happens in the For Each itself, so an element of the wrong type throws outside the
    ''' per-item Try.
    ''' </summary>
    Public ItemCollection As New Collection
    ''' <summary>
    ''' These four colors are copied into each label by ApplyFieldLabelLayout, so changing them
    ''' restyles only rows built afterwards.
    ''' </summary>
    Public bgEnterColor As Color
    Public bgLeaveColor As Color
    Public txtEnterColor As Color
    Public txtLeaveColor As Color
    ''' <summary>
    ''' Layout cursor: y grows by row height plus paddingInt for every row added and ends as the
    ''' bottom of the content.
    ''' </summary>
    Public x As Integer
    Public y As Integer
    Public paddingInt As Integer
    ''' <summary>
    ''' Total pixel height of the rows, reapplied to AutoScrollMinSize on resize and before every
    ''' wheel scroll.
    ''' </summary>
    Private contentHeight As Integer = 0
    Public Event item_Clicked(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Public Event item_MouseRelease(sender As Object, e As MouseEventArgs)
    Public Event item_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
    Public Event item_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
    Public Event item_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs)
    Public Event item_MouseLeave(sender As Object, e As System.EventArgs)
    Public Event item_MouseEnter(sender As Object, e As System.EventArgs)
    ''' <summary>
    ''' NewValue in the event args carries the vertical offset as a positive number.
    ''' </summary>
    Public Event listbox_Scrolling(sender As ListBox, e As ScrollEventArgs)
    ''' <summary>
    ''' Case-insensitive substring match on field names; an empty value shows every field. Only the
    ''' parameterless UpdateItems reads it.
    ''' </summary>
    Public Filter As String = ""
    ''' <summary>
    ''' Set on a left-button press; nothing in this class resets it.
    ''' </summary>
    Public MouseIsDown As Boolean = False

    ''' <summary>
    ''' Handlers are attached to the sender's events but act on Me, and each call attaches another
    ''' pair, so a second call makes every wheel notch scroll twice.
    ''' </summary>
    Public Sub ListBox_Load(sender As ListBox)
        DevExpress.UserSkins.BonusSkins.Register()
        Skins.SkinManager.EnableFormSkins()
        sender.AutoScroll = True
        sender.LookAndFeel.UseDefaultLookAndFeel = True
        AddHandler sender.Scroll, AddressOf listBox_Scroll
        AddHandler sender.MouseWheel, AddressOf listBox_MouseWheel
    End Sub
    Private Sub listBox_Scroll(sender As Object, e As XtraEditors.XtraScrollEventArgs)
        ' AutoScrollPosition.Y is zero or negative once scrolled, so Math.Abs turns, for example,
        ' -120 into the offset 120.
        RaiseEvent listbox_Scrolling(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, Math.Abs(AutoScrollPosition.Y)))
    End Sub

    ''' <summary>
    ''' Rebuilds every field that passes Filter, after disposing the previous rows.
    ''' </summary>
    Public Sub UpdateItems()
        SuspendLayout()
        Try

            DisposeItemControls()

            ' Restart the cursor at the top-left; padding drops to 0 when GetFontSizeDelta returns
            ' a positive delta, packing enlarged rows tighter.
            x = 2
            y = 4
            paddingInt = 1
            Dim fontSizeDelta = GetFontSizeDelta(CurrentDpiScale(), False)
            If fontSizeDelta > 0 Then paddingInt = 0

            For Each itemField As VDMField In ItemCollection
                ' Example: Filter "id" matches "CustomerID". Contains("") is also true, so an
                ' empty Filter passes either way.
                If itemField.FieldName.ToUpper.Contains(Filter.ToUpper) Or Filter = "" Then
                    Try
                        Me.Label = New XtraEditors.LabelControl

                        With Me.Label
                            ApplyFieldLabelLayout(Me.Label, fontSizeDelta)
                            .Tag = itemField.FieldName
                            .Name = itemField.FieldName
                            .Text = itemField.FieldName
                            .Location = New Point(x, y)
                            .Appearance.ImageList = VDMMain.SVGCollectionDatatypes
                            ' Index and key shows icon 8 with 9 on hover; index only shows 9; key
                            ' only shows 8 with the data-type icon on hover; otherwise the
                            ' data-type icon is shown.
                            If itemField.IsIndex Then
                                If itemField.IsKey Then
                                    .Appearance.ImageIndex = 8
                                    .AppearanceHovered.ImageIndex = 9
                                Else
                                    .Appearance.ImageIndex = 9
                                End If
                            ElseIf itemField.IsKey Then
                                .Appearance.ImageIndex = 8
                                .AppearanceHovered.ImageIndex = itemField.DataTypeIndex
                            Else
                                .Appearance.ImageIndex = itemField.DataTypeIndex
                            End If
                            .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                            .LineVisible = False
                        End With

                        ' Height was fixed by ApplyFieldLabelLayout, so with an 18-pixel row and
                        ' padding 1 each row advances y by 19.
                        y += Me.Label.Height + paddingInt
                        ' Needed for the label's DragEnter and DragDrop events to fire at all.
                        Me.Label.AllowDrop = True

                        Me.Controls.Add(Me.Label)

                        AddHandler Me.Label.MouseEnter, AddressOf item_Enter
                        AddHandler Me.Label.MouseWheel, AddressOf item_MouseWheel
                        AddHandler Me.Label.MouseLeave, AddressOf item_Leave
                        AddHandler Me.Label.MouseMove, AddressOf Listbox_MouseMove
                        AddHandler Me.Label.MouseDown, AddressOf item_MouseDown
                        AddHandler Me.Label.MouseUp, AddressOf item_MouseUp
                        AddHandler Me.Label.DragEnter, AddressOf item_DragEntered
                        AddHandler Me.Label.DragDrop, AddressOf item_DragDropped

                    Catch fieldEx As Exception
                        ' A failing field is logged and skipped, and the loop continues with the
                        ' next one.
                        WriteLog(ProcessID, RunInfo.View.ViewName, "Error adding field to list. " + fieldEx.Message, False, "UpdateItems", "Error", 19874, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                End If
            Next

        Finally
            ' Running in Finally guarantees ResumeLayout balances the SuspendLayout even when the
            ' loop throws.
            FinishItemsUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Overload chosen by passing any argument: it lists only fields that are an index or a key,
    ''' ignores Filter and keeps padding at 1 whatever the font delta.
    ''' </summary>
    Public Sub UpdateItems(IndexOnly)
        SuspendLayout()
        Try
            DisposeItemControls()

            x = 2
            y = 4
            paddingInt = 1
            Dim fontSizeDelta = GetFontSizeDelta(CurrentDpiScale(), False)
            For Each itemField As VDMField In ItemCollection
                Try
                    If itemField.IsIndex Or itemField.IsKey Then
                        Me.Label = New XtraEditors.LabelControl

                        With Me.Label
                            ApplyFieldLabelLayout(Me.Label, fontSizeDelta)
                            .Tag = itemField.FieldName
                            .Name = itemField.FieldName
                            .Text = itemField.FieldName
                            .Location = New Point(x, y)
                            .Appearance.ImageList = VDMMain.SVGCollectionDatatypes
                            If itemField.IsIndex Then
                                If itemField.IsKey Then
                                    .Appearance.ImageIndex = 8
                                    .AppearanceHovered.ImageIndex = 9
                                Else
                                    .Appearance.ImageIndex = 9
                                End If
                            ElseIf itemField.IsKey Then
                                .Appearance.ImageIndex = 8
                                .AppearanceHovered.ImageIndex = itemField.DataTypeIndex
                            Else
                                .Appearance.ImageIndex = itemField.DataTypeIndex
                            End If
                            .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                            .LineVisible = False
                        End With

                        y += Me.Label.Height + paddingInt
                        Me.Label.AllowDrop = True

                        Me.Controls.Add(Me.Label)

                        AddHandler Me.Label.MouseEnter, AddressOf item_Enter
                        AddHandler Me.Label.MouseWheel, AddressOf item_MouseWheel
                        AddHandler Me.Label.MouseLeave, AddressOf item_Leave
                        AddHandler Me.Label.MouseMove, AddressOf Listbox_MouseMove
                        AddHandler Me.Label.MouseDown, AddressOf item_MouseDown
                        AddHandler Me.Label.MouseUp, AddressOf item_MouseUp
                        AddHandler Me.Label.DragEnter, AddressOf item_DragEntered
                        AddHandler Me.Label.DragDrop, AddressOf item_DragDropped

                    End If
                Catch fieldEx As Exception
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Error adding field to list. " + fieldEx.Message, False, "UpdateItems", "Error", 19874, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                End Try
            Next
        Finally
            FinishItemsUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' Unlike UpdateItems, existing rows are not disposed and x and y are not reset, so new rows
    ''' are appended below the current y. No icon index is set, and with no per-item Try one bad
    ''' value ends the loop, though Finally still runs.
    ''' </summary>
    Public Sub UpdateVoVItems()

        SuspendLayout()
        Try
            paddingInt = 1

            Dim fontSizeDelta = GetFontSizeDelta(CurrentDpiScale(), False)
            For Each itemValue As String In ItemCollection
                Me.Label = New XtraEditors.LabelControl

                With Me.Label
                    ApplyFieldLabelLayout(Me.Label, fontSizeDelta)
                    .Tag = itemValue
                    .Name = itemValue
                    .Text = itemValue
                    .Location = New Point(x, y)

                    .Appearance.ImageList = VDMMain.SVGCollectionDatatypes
                    .ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
                    .LineVisible = False
                End With

                y += Me.Label.Height + paddingInt
                Me.Label.AllowDrop = True

                Me.Controls.Add(Me.Label)

                AddHandler Me.Label.MouseEnter, AddressOf item_Enter
                AddHandler Me.Label.MouseWheel, AddressOf item_MouseWheel
                AddHandler Me.Label.MouseLeave, AddressOf item_Leave
                AddHandler Me.Label.MouseMove, AddressOf Listbox_MouseMove
                AddHandler Me.Label.MouseDown, AddressOf item_MouseDown
                AddHandler Me.Label.MouseUp, AddressOf item_MouseUp
                AddHandler Me.Label.DragEnter, AddressOf item_DragEntered
                AddHandler Me.Label.DragDrop, AddressOf item_DragDropped
            Next

        Finally
            FinishItemsUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' With AutoSizeMode None, every row gets the same fixed width and height, and long text is cut
    ''' with an ellipsis instead of widening the label.
    ''' </summary>
    Private Sub ApplyFieldLabelLayout(fieldLabel As XtraEditors.LabelControl, fontDelta As Integer)
        Dim scale = CurrentDpiScale()

        fieldLabel.AutoSizeMode = LabelAutoSizeMode.None
        fieldLabel.Width = FieldLabelWidth()
        fieldLabel.Height = FieldRowHeight()
        ' Horizontal padding scales with DPI: at scale 1.5 it becomes 3 pixels left and 6 right.
        fieldLabel.Padding = New Padding(ScalePixel(2, scale), 0, ScalePixel(4, scale), 0)
        fieldLabel.BackColor = bgLeaveColor
        fieldLabel.ForeColor = txtLeaveColor
        fieldLabel.Appearance.BackColor = bgLeaveColor
        fieldLabel.Appearance.ForeColor = txtLeaveColor
        fieldLabel.Appearance.Options.UseBackColor = True
        fieldLabel.Appearance.Options.UseForeColor = True
        fieldLabel.AppearanceDisabled.BackColor = bgLeaveColor
        fieldLabel.AppearanceDisabled.ForeColor = txtLeaveColor
        fieldLabel.AppearanceDisabled.Options.UseBackColor = True
        fieldLabel.AppearanceDisabled.Options.UseForeColor = True
        fieldLabel.Appearance.FontSizeDelta = fontDelta
        fieldLabel.Appearance.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        fieldLabel.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        fieldLabel.AppearanceHovered.BackColor = bgEnterColor
        fieldLabel.AppearanceHovered.ForeColor = txtEnterColor
        fieldLabel.AppearanceHovered.Options.UseBackColor = True
        fieldLabel.AppearanceHovered.Options.UseForeColor = True
        fieldLabel.LineVisible = False
    End Sub

    Private Sub DisposeItemControls()
        ' Resetting the scroll first makes the Location values given to new labels match content
        ' coordinates; while scrolled, they would be shifted by the offset.
        AutoScrollPosition = Point.Empty

        Do While Controls.Count > 0
            ' Disposing a child removes it from Controls, so the count shrinks until the loop
            ' ends; taking the last one avoids shifting indexes.
            Controls(Controls.Count - 1).Dispose()
        Loop

        Me.Label = Nothing
    End Sub

    ''' <summary>
    ''' Prefers the control's DPI over 96, for example 144 gives 1.5; falls back to heightscale when
    ''' positive, then to 1. Errors are swallowed so each source falls through to the next.
    ''' </summary>
    Private Function CurrentDpiScale() As Single
        Try
            If Net48.DeviceDpi(Me) > 0 Then Return Net48.DeviceDpi(Me) / 96.0F
        Catch ex As Exception
        End Try

        Try
            If heightscale IsNot Nothing AndAlso CDbl(heightscale) > 0 Then Return CSng(heightscale)
        Catch ex As Exception
        End Try

        Return 1.0F
    End Function

    Private Function ScalePixel(value As Integer, scale As Single) As Integer
        ' At least 1 so small paddings never vanish; CInt rounds half to even, so 2 × 1.25 = 2.5
        ' becomes 2.
        Return Math.Max(1, CInt(value * scale))
    End Function

    Private Function FieldRowHeight() As Integer
        ' Row height follows the control font: measured "Ag" height plus 2, never below 18.
        Dim textHeight = TextRenderer.MeasureText("Ag", Font).Height
        Return Math.Max(18, textHeight + 2)
    End Function

    Private Function FieldLabelWidth() As Integer
        ' Leaves room for a visible vertical scrollbar plus a 6-pixel margin, never narrower than
        ' 24.
        Dim scrollBarWidth = If(VerticalScroll.Visible, SystemInformation.VerticalScrollBarWidth, 0)
        Return Math.Max(24, ClientSize.Width - scrollBarWidth - 6)
    End Function

    Private Sub FinishItemsUpdate()
        ' Example: ten 19-pixel rows starting at y = 4 leave y = 194, so the content height is 194
        ' + 1 + 2 = 197.
        contentHeight = Math.Max(0, y + paddingInt + 2)
        ResumeLayout(True)
        AutoScrollMinSize = New Size(0, contentHeight)
        ' Widths are set after ResumeLayout and the new AutoScrollMinSize so that FieldLabelWidth
        ' sees whether the scrollbar is now visible.
        UpdateFieldLabelWidths()
    End Sub

    Private Sub UpdateFieldLabelWidths()
        Dim labelWidth = FieldLabelWidth()

        For Each itemControl As Control In Controls
            If TypeOf itemControl Is XtraEditors.LabelControl Then
                itemControl.Width = labelWidth
            End If
        Next
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ' A resize can show or hide the scrollbar, so the content height and label widths are
        ' applied again.
        AutoScrollMinSize = New Size(AutoScrollMinSize.Width, contentHeight)
        UpdateFieldLabelWidths()
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)

        ' Taking focus on hover routes wheel messages to this list.
        If CanFocus Then Focus()
    End Sub

    Private Sub listBox_MouseWheel(sender As Object, e As MouseEventArgs)
        HandleMouseWheel(e)
    End Sub

    Private Sub HandleMouseWheel(e As MouseEventArgs)
        ' Scrolls by whole rows: the step is row height plus padding times the system wheel lines,
        ' so delta +120 with a 19-pixel step and 3 lines moves up 57, clamped to 0 and the
        ' maximum.
        If Not VerticalScroll.Visible OrElse e.Delta = 0 Then Return

        Dim scrollLines = Math.Max(1, SystemInformation.MouseWheelScrollLines)
        Dim scrollStep = FieldRowHeight() + paddingInt
        ' Reapplied so VerticalScroll reflects the current content before its value is read.
        AutoScrollMinSize = New Size(AutoScrollMinSize.Width, contentHeight)

        Dim currentScroll = Math.Max(0, VerticalScroll.Value)
        Dim maxScroll = MaxVerticalScrollOffset()
        Dim newScroll = currentScroll - (Math.Sign(e.Delta) * scrollStep * scrollLines)
        newScroll = Math.Max(0, Math.Min(maxScroll, newScroll))

        If newScroll <> currentScroll Then
            AutoScrollPosition = New Point(0, newScroll)
            ' Raised only when the position actually changes, so a scroll at either end stays
            ' silent.
            RaiseEvent listbox_Scrolling(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, newScroll))
        End If

        MarkMouseWheelHandled(e)
    End Sub

    Private Function MaxVerticalScrollOffset() As Integer
        AutoScrollMinSize = New Size(AutoScrollMinSize.Width, contentHeight)

        ' Takes the larger of the scrollbar's reachable maximum and content minus client height;
        ' for example, content 197 in a 100-pixel client gives 97.
        Dim scrollBarMax = Math.Max(0, VerticalScroll.Maximum - VerticalScroll.LargeChange + 1)
        Dim contentMax = Math.Max(0, contentHeight - ClientSize.Height)
        Return Math.Max(scrollBarMax, contentMax)
    End Function

    Private Sub MarkMouseWheelHandled(e As MouseEventArgs)
        If TypeOf e Is HandledMouseEventArgs Then
            ' Marking the event handled keeps the wheel notch from also being processed by parent
            ' controls.
            CType(e, HandledMouseEventArgs).Handled = True
        End If
    End Sub

    ''' <summary>
    ''' MouseUp supplies MouseEventArgs, which this EventArgs parameter accepts through a relaxed
    ''' delegate.
    ''' </summary>
    Private Sub item_MouseUp(sender As LabelControl, e As EventArgs)
        RaiseEvent item_MouseRelease(sender, e)
    End Sub
    Private Sub item_Enter(sender As LabelControl, e As EventArgs)
        If CanFocus Then Focus()

        ' ItemId is updated before the event is raised, so handlers can read it.
        ItemId = sender.Tag
        RaiseEvent item_MouseEnter(sender, e)
    End Sub
    Private Sub item_MouseWheel(sender As LabelControl, e As MouseEventArgs)
        ' Wheel events over a row scroll the list exactly as they would over its empty area.
        HandleMouseWheel(e)
        MarkMouseWheelHandled(e)
    End Sub
    Private Sub item_Leave(sender As LabelControl, e As EventArgs)
        RaiseEvent item_MouseLeave(sender, e)
    End Sub
    Private Sub Listbox_MouseMove(sender As LabelControl, e As System.Windows.Forms.MouseEventArgs)
        ' Resets the cursor on every move over a row.
        Cursor = Cursors.Arrow
        RaiseEvent item_MouseMove(sender, e)
    End Sub
    Private Sub item_MouseDown(sender As LabelControl, e As System.Windows.Forms.MouseEventArgs)
        ' Only the left button sets MouseIsDown and raises item_Clicked; other buttons are
        ' ignored.
        Select Case e.Button
            Case MouseButtons.Left
                MouseIsDown = True
                RaiseEvent item_Clicked(sender, e)
        End Select
    End Sub
    Private Sub item_DragEntered(sender As LabelControl, e As System.Windows.Forms.DragEventArgs)
        ' Forwarded only when the dragged data is a LabelControl; otherwise no handler sets an
        ' effect, so the drop is refused and DragDrop does not fire.
        If e.Data.GetDataPresent(GetType(XtraEditors.LabelControl)) Then
            RaiseEvent item_DragEnter(sender, e)
        End If
    End Sub
    Private Sub item_DragDropped(sender As LabelControl, e As System.Windows.Forms.DragEventArgs)
        ' Not rechecked here, because only drags accepted in DragEnter can reach DragDrop.
        RaiseEvent item_DragDrop(sender, e)
    End Sub
End Class
