' Themes, lays out and repaints the linking tables, which are panels holding a bold label, a
' filter TextEdit, a filter button and a ListBox of field labels. Surface colors come from the
' tvFiles tree list's appearances, falling back to the current skin and then to PanelLinking, and
' each text color is picked from its surface's brightness. The refresh paths walk the children of
' PanelLinking and PanelVoVs, apply layout and then theme, and finish with a repaint. During a
' bulk load, that work waits until the outermost EndLinkingTableBulkLoad. Dropping a field on a
' field in another list opens a join-type menu with colored swatches, and the menu is disposed
' after it closes.
Option Compare Text

Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region " Objects & Variables "

    ''' <summary>
    ''' Label where a field drag began. Both drop handlers read StartControl.Parent.Name, so it must
    ''' be set before any drop arrives.
    ''' </summary>
    Private StartControl As System.Windows.Forms.Control
    ''' <summary>
    ''' Set to the drop-target label only when that label sits in a different list from
    ''' StartControl.
    ''' </summary>
    Private EndControl As System.Windows.Forms.Control
    ''' <summary>
    ''' Colors the hovered label had before GLMouseEnter recolored it. GLMouseLeave restores them
    ''' and then resets both to the default Color value.
    ''' </summary>
    Private PreviousBGColor As Color
    Private PreviousTxtColor As Color
    ''' <summary>
    ''' TextEdits queued for debounced filtering. ClearLinkingTableControls empties the set and
    ''' stops linkingFieldFilterDebounceTimer before disposing tables.
    ''' </summary>
    Private ReadOnly pendingLinkingFieldFilters As New HashSet(Of TextEdit)
    ''' <summary>
    ''' Nesting count of bulk loads. Only the End call that brings it to zero does the finishing
    ''' work.
    ''' </summary>
    Private LinkingTableBulkLoadDepth As Integer
    ''' <summary>
    ''' Overlay shown during a bulk load, closed and cleared by the outermost
    ''' EndLinkingTableBulkLoad.
    ''' </summary>
    Private LinkingTableBulkOverlayHandle As IOverlaySplashScreenHandle
#End Region

    ''' <summary>
    ''' Finishes a bulk load only at the outermost level. With a depth of 2, the first call drops it
    ''' to 1 and returns, and the second reaches 0, optionally repopulates the field lists and
    ''' rethemes.
    ''' </summary>
    Public Sub EndLinkingTableBulkLoad(report As ViewInfo, repopulateFieldLists As Boolean)
        ' An End call with no open bulk load is ignored, so the depth never goes negative.
        If LinkingTableBulkLoadDepth = 0 Then Return
        LinkingTableBulkLoadDepth -= 1
        If LinkingTableBulkLoadDepth > 0 Then Return

        Try
            ' Repopulation runs only when the caller asks for it and supplies a report.
            If repopulateFieldLists AndAlso report IsNot Nothing Then
                GlobalVars.RepopulateFields(report, False)
            End If
            RefreshLinkingTableTheme()
        Finally
            ' These steps run even if repopulating or retheming throws, so layout is always
            ' resumed and the overlay always closed.
            If PanelLinking IsNot Nothing AndAlso Not PanelLinking.IsDisposed Then
                PanelLinking.ResumeLayout(True)
            End If
            CloseProgressPanel(LinkingTableBulkOverlayHandle)
            LinkingTableBulkOverlayHandle = Nothing
            RepaintLinkingSurface(False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every PanelControl table from PanelLinking except the one named Panel1, and disposes
    ''' each removed table. Pending filter work is dropped first, so the timer cannot fire against
    ''' tables that no longer exist.
    ''' </summary>
    Public Sub ClearLinkingTableControls()
        If PanelLinking Is Nothing OrElse PanelLinking.IsDisposed Then
            Return
        End If

        pendingLinkingFieldFilters.Clear()
        linkingFieldFilterDebounceTimer.Stop()

        ' Walks backwards because RemoveAt shifts the later controls down one index.
        For i = PanelLinking.Controls.Count - 1 To 0 Step -1
            Dim ctrl = PanelLinking.Controls(i)
            ' Under Option Compare Text this name comparison ignores case, so "panel1" is kept as
            ' well.
            If TypeOf ctrl Is PanelControl AndAlso ctrl.Name <> "Panel1" Then
                PanelLinking.Controls.RemoveAt(i)
                ctrl.Dispose()
            End If
        Next
    End Sub


    ''' <summary>
    ''' Both scroll handlers repaint with True, unlike the False passed after theme refreshes and
    ''' bulk loads.
    ''' </summary>
    Private Sub GLScroll(sender As Object, e As ScrollEventArgs)
        RepaintLinkingSurface(True)
    End Sub

    Private Sub MouseScroll(sender As Object, e As MouseEventArgs)
        RepaintLinkingSurface(True)
    End Sub


    ''' <summary>
    ''' Restores the colors that GLMouseEnter saved, so it depends on the enter event having run
    ''' first for the same label.
    ''' </summary>
    Private Sub GLMouseLeave(sender As Object, e As EventArgs)
        Dim parentList = CType(sender.parent, ListBox)
        ApplyLinkingFieldColors(DirectCast(sender, LabelControl), PreviousBGColor, PreviousTxtColor)
        PreviousBGColor = Nothing
        PreviousTxtColor = Nothing
    End Sub
    ''' <summary>
    ''' Saves the label's current colors and applies the parent list's hover colors. parentList is
    ''' typed Object, so bgEnterColor and TxtEnterColor are resolved at run time.
    ''' </summary>
    Private Sub GLMouseEnter(sender As Object, e As EventArgs)
        Dim parentList As Object = CType(sender.parent, ListBox)
        Dim fieldLabel = DirectCast(sender, LabelControl)
        PreviousBGColor = fieldLabel.BackColor
        PreviousTxtColor = fieldLabel.ForeColor
        ApplyLinkingFieldColors(fieldLabel, parentList.bgEnterColor, parentList.TxtEnterColor)
    End Sub


    ''' <summary>
    ''' Writes the colors to the control properties, to Appearance and to AppearanceDisabled. The
    ''' Use flags make the DevExpress appearance take the values over the skin, and a disabled label
    ''' keeps the same colors.
    ''' </summary>
    Private Sub ApplyLinkingFieldColors(fieldLabel As LabelControl, labelBackColor As Color, labelForeColor As Color)
        If fieldLabel Is Nothing Then Return

        fieldLabel.BackColor = labelBackColor
        fieldLabel.ForeColor = labelForeColor

        fieldLabel.Appearance.BackColor = labelBackColor
        fieldLabel.Appearance.ForeColor = labelForeColor
        fieldLabel.Appearance.Options.UseBackColor = True
        fieldLabel.Appearance.Options.UseForeColor = True

        fieldLabel.AppearanceDisabled.BackColor = labelBackColor
        fieldLabel.AppearanceDisabled.ForeColor = labelForeColor
        fieldLabel.AppearanceDisabled.Options.UseBackColor = True
        fieldLabel.AppearanceDisabled.Options.UseForeColor = True
    End Sub

    ''' <summary>
    ''' Puts every field label in every table back to its list's leave colors. Tables without a
    ''' field list are skipped.
    ''' </summary>
    Private Sub ResetLinkingFieldColors()
        If PanelLinking Is Nothing OrElse PanelLinking.IsDisposed Then Return

        For Each ctrl As Control In PanelLinking.Controls
            Dim fieldList = ReturnLinkingFieldList(ctrl)
            If fieldList Is Nothing Then Continue For

            For Each child As Control In fieldList.Controls
                If TypeOf child Is LabelControl Then
                    ApplyLinkingFieldColors(DirectCast(child, LabelControl), fieldList.bgLeaveColor, fieldList.txtLeaveColor)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' PanelLinking tables get layout and theme, while PanelVoVs tables get theme only. Each panel
    ''' is repainted once after its loop.
    ''' </summary>
    Private Sub RefreshLinkingTableTheme()
        If PanelLinking IsNot Nothing Then
            For Each ctrl As Control In PanelLinking.Controls
                ApplyLinkingTableLayout(ctrl)
                ApplyLinkingTableTheme(ctrl)
            Next
            RepaintLinkingSurface(False)
        End If

        If PanelVoVs IsNot Nothing Then
            For Each ctrl As Control In PanelVoVs.Controls
                ApplyLinkingTableTheme(ctrl)
            Next
            RepaintVoVLinkingSurface(False)
        End If
    End Sub

    ''' <summary>
    ''' Skipped while the form is disposing, since BeginInvoke needs a live handle. The refresh is
    ''' queued to run after the current message, and it takes the DPI layout path.
    ''' </summary>
    Private Sub RefreshLinkingTableThemeAfterThemeChange()
        If IsDisposed OrElse Disposing Then Return
        BeginInvoke(CType(Sub() RefreshLinkingTableLayoutAfterDpiChange(), Action))
    End Sub

    ''' <summary>
    ''' Reads the current DPI scale first, so every DpiPx call below uses the new value. Layout is
    ''' suspended while each table is re-laid out, has its list items rebuilt and is rethemed, and
    ''' it is resumed in Finally even on failure.
    ''' </summary>
    Private Sub RefreshLinkingTableLayoutAfterDpiChange()
        RefreshCurrentDpiScale()

        If PanelLinking IsNot Nothing AndAlso Not PanelLinking.IsDisposed Then
            PanelLinking.SuspendLayout()
            Try
                For Each ctrl As Control In PanelLinking.Controls
                    ApplyLinkingTableLayout(ctrl)

                    Dim fieldList = ReturnLinkingFieldList(ctrl)
                    If fieldList IsNot Nothing Then
                        fieldList.UpdateItems()
                    End If

                    ApplyLinkingTableTheme(ctrl)
                Next
            Finally
                PanelLinking.ResumeLayout(True)
            End Try

            RepaintLinkingSurface(False)
        End If

        If PanelVoVs IsNot Nothing AndAlso Not PanelVoVs.IsDisposed Then
            For Each ctrl As Control In PanelVoVs.Controls
                ApplyLinkingTableTheme(ctrl)
            Next
            RepaintVoVLinkingSurface(False)
        End If
    End Sub

    ''' <summary>
    ''' Positions one table's children from DPI-scaled constants. Where DpiPx returns its argument
    ''' and the text is 15 px high, textBoxHeight is max(22, 21) = 22, rowBottom is 54 and the top
    ''' padding is 64, so the list begins below the filter row.
    ''' </summary>
    Private Sub ApplyLinkingTableLayout(tableControl As Control)
        If tableControl Is Nothing OrElse tableControl.IsDisposed Then Return

        Dim sideInset = DpiPx(8, tableControl)
        Dim fieldRowHeight = DpiPx(26, tableControl)
        Dim fieldTop = DpiPx(32, tableControl)
        ' The filter row grows with the font but is never shorter than the scaled 22 px.
        Dim textBoxHeight = Math.Max(DpiPx(22, tableControl), TextRenderer.MeasureText("Filter fields", tableControl.Font).Height + DpiPx(6, tableControl))
        Dim rowBottom = fieldTop + textBoxHeight
        Dim textInset = rowBottom + DpiPx(10, tableControl)

        tableControl.Padding = New Padding(sideInset, textInset, sideInset, sideInset)

        For Each child As Control In tableControl.Controls
            If TypeOf child Is LabelControl Then
                Dim fieldLabel = DirectCast(child, LabelControl)
                fieldLabel.Location = New Point(DpiPx(1, tableControl), DpiPx(3, tableControl))
                fieldLabel.Height = fieldRowHeight
                ' The Math.Max floors keep widths at least the scaled 40 px on narrow tables.
                fieldLabel.Width = Math.Max(DpiPx(40, tableControl), tableControl.ClientSize.Width - DpiPx(46, tableControl))
                fieldLabel.Padding = New Padding(DpiPx(10, tableControl), 0, DpiPx(4, tableControl), 0)
            ElseIf TypeOf child Is TextEdit Then
                Dim filterEdit = CType(child, TextEdit)
                filterEdit.Location = New Point(DpiPx(10, tableControl), fieldTop)
                filterEdit.Height = textBoxHeight
                filterEdit.Width = Math.Max(DpiPx(40, tableControl), tableControl.ClientSize.Width - DpiPx(54, tableControl))
                filterEdit.Properties.ContextImageOptions.SvgImageSize = New Size(12, 12)
            ElseIf TypeOf child Is SimpleButton Then
                Dim filterButton = CType(child, SimpleButton)
                filterButton.Width = DpiPx(24, tableControl)
                filterButton.Height = textBoxHeight
                ' Right-aligns the button 10 px from the edge. With a 200 px client width, the
                ' edit spans 10 to 156 and the button spans 166 to 190.
                filterButton.Left = Math.Max(DpiPx(10, tableControl), tableControl.ClientSize.Width - filterButton.Width - DpiPx(10, tableControl))
                filterButton.Top = fieldTop
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives the table, label, filter edit and button the shell color, and the ListBox the list
    ''' color. Each text color is computed from the surface it sits on.
    ''' </summary>
    Private Sub ApplyLinkingTableTheme(tableControl As Control)
        If tableControl Is Nothing Then Return

        Dim shellBackColor = LinkingTableShellBackColor()
        Dim listBackColor = LinkingTableBackColor()
        Dim shellForeColor = ReadableForeColor(shellBackColor)
        Dim listForeColor = ReadableForeColor(listBackColor)

        tableControl.BackColor = shellBackColor
        tableControl.ForeColor = shellForeColor

        Dim scrollablePanel = TryCast(tableControl, PanelControl)
        If scrollablePanel IsNot Nothing Then
            ' Turning on the default look and feel makes the panel follow the application skin,
            ' while the Appearance flags still pin its colors.
            scrollablePanel.LookAndFeel.UseDefaultLookAndFeel = True
            scrollablePanel.Appearance.BackColor = shellBackColor
            scrollablePanel.Appearance.ForeColor = shellForeColor
            scrollablePanel.Appearance.Options.UseBackColor = True
            scrollablePanel.Appearance.Options.UseForeColor = True
        End If

        For Each child As Control In tableControl.Controls
            If TypeOf child Is LabelControl Then
                Dim fieldLabel = CType(child, LabelControl)
                ApplyLinkingFieldColors(fieldLabel, Color.Transparent, shellForeColor)
                ' Creates a bold font only when the label does not already use one, so repeated
                ' refreshes do not allocate a new Font each time.
                If Not (fieldLabel.Appearance.Options.UseFont AndAlso fieldLabel.Appearance.Font.Bold) Then
                    fieldLabel.Appearance.Font = New Font(fieldLabel.Font, FontStyle.Bold)
                End If
                fieldLabel.Appearance.Options.UseFont = True
            ElseIf TypeOf child Is TextEdit Then
                Dim filterEdit = CType(child, TextEdit)
                filterEdit.BackColor = shellBackColor
                filterEdit.ForeColor = shellForeColor

                filterEdit.Properties.Appearance.BackColor = shellBackColor
                filterEdit.Properties.Appearance.ForeColor = shellForeColor
                filterEdit.Properties.Appearance.Options.UseBackColor = True
                filterEdit.Properties.Appearance.Options.UseForeColor = True

                filterEdit.Properties.AppearanceFocused.BackColor = shellBackColor
                filterEdit.Properties.AppearanceFocused.ForeColor = shellForeColor
                filterEdit.Properties.AppearanceFocused.Options.UseBackColor = True
                filterEdit.Properties.AppearanceFocused.Options.UseForeColor = True
                filterEdit.Properties.LookAndFeel.UseDefaultLookAndFeel = True
            ElseIf TypeOf child Is SimpleButton Then
                Dim filterButton = CType(child, SimpleButton)
                filterButton.LookAndFeel.UseDefaultLookAndFeel = True
                filterButton.Appearance.BackColor = shellBackColor
                filterButton.Appearance.ForeColor = shellForeColor
                filterButton.Appearance.Options.UseBackColor = True
                filterButton.Appearance.Options.UseForeColor = True
            ElseIf TypeOf child Is ListBox Then
                Dim fieldList = CType(child, ListBox)
                fieldList.BackColor = listBackColor
                fieldList.ForeColor = listForeColor
                ' A transparent leave background lets the list's BackColor show through behind the
                ' field labels.
                fieldList.bgLeaveColor = Color.Transparent
                fieldList.txtLeaveColor = listForeColor
                fieldList.bgEnterColor = LinkingFieldHoverBackColor()
                fieldList.TxtEnterColor = ReadableForeColor(fieldList.bgEnterColor)

                ' Recolors existing field labels immediately, since hover colors are applied only
                ' on mouse events.
                For Each listChild As Control In fieldList.Controls
                    If TypeOf listChild Is LabelControl Then
                        ApplyLinkingFieldColors(DirectCast(listChild, LabelControl), fieldList.bgLeaveColor, fieldList.txtLeaveColor)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tries tvFiles' own colors first, then the skin's light panel color with alpha removed, then
    ''' PanelLinking.BackColor. Lookup exceptions are swallowed, so the search moves on to the next
    ''' source.
    ''' </summary>
    Private Function LinkingTableBackColor() As Color
        Try
            Dim filterBackColor = ReturnTVFilesBackColor()
            If IsUsableColor(filterBackColor) Then Return filterBackColor
        Catch lookupFailure As Exception
        End Try

        Try
            Dim currentSkin = CommonSkins.GetSkin(UserLookAndFeel.Default)
            Dim panelElement = currentSkin(CommonSkins.SkinGroupPanelLight)
            Dim panelColor = currentSkin.TranslateColor(panelElement.Color.BackColor)
            If IsUsableColor(panelColor) Then
                Return Color.FromArgb(panelColor.R, panelColor.G, panelColor.B)
            End If
        Catch lookupFailure As Exception
        End Try

        Return PanelLinking.BackColor
    End Function

    ''' <summary>
    ''' Prefers the tree list's filter-area color and otherwise falls back to the table background.
    ''' </summary>
    Private Function LinkingTableShellBackColor() As Color
        Try
            Dim filterAreaColor = ReturnTVFilesFilterBackColor()
            If IsUsableColor(filterAreaColor) Then Return filterAreaColor
        Catch lookupFailure As Exception
        End Try

        Return LinkingTableBackColor()
    End Function

    ''' <summary>
    ''' Candidates are checked in the order FilterPanel appearance, Row, Empty, then control
    ''' BackColor, and the first usable one is returned as opaque. Failing all of those, the tree
    ''' background lightened by 20% is used. Color.Empty makes the caller fall back further.
    ''' </summary>
    Private Function ReturnTVFilesFilterBackColor() As Color
        If tvFiles Is Nothing OrElse tvFiles.IsDisposed Then Return Color.Empty

        Dim filterColor = ReturnTreeListAppearanceBackColor("FilterPanel")
        Dim candidates As New List(Of Color) From {
            filterColor,
            tvFiles.Appearance.Row.BackColor,
            tvFiles.Appearance.Empty.BackColor,
            tvFiles.BackColor
        }

        For Each candidate In candidates
            If IsUsableColor(candidate) AndAlso candidate <> Color.Transparent Then
                Return Color.FromArgb(candidate.R, candidate.G, candidate.B)
            End If
        Next

        Dim fallbackColor = ReturnTVFilesBackColor()
        If IsUsableColor(fallbackColor) Then
            Return ControlPaint.Light(fallbackColor, 0.2F)
        End If

        Return Color.Empty
    End Function

    ''' <summary>
    ''' Reads an appearance's BackColor by property name through reflection. A missing property, a
    ''' null appearance, a non-Color value or any exception yields Color.Empty.
    ''' </summary>
    Private Function ReturnTreeListAppearanceBackColor(appearanceName As String) As Color
        Try
            Dim propertyInfo = tvFiles.Appearance.GetType().GetProperty(appearanceName)
            If propertyInfo Is Nothing Then Return Color.Empty

            Dim appearanceObject = propertyInfo.GetValue(tvFiles.Appearance, Nothing)
            If appearanceObject Is Nothing Then Return Color.Empty

            Dim backColorProperty = appearanceObject.GetType().GetProperty("BackColor")
            If backColorProperty Is Nothing Then Return Color.Empty

            Dim value = backColorProperty.GetValue(appearanceObject, Nothing)
            If TypeOf value Is Color Then
                Return CType(value, Color)
            End If
        Catch lookupFailure As Exception
        End Try

        Return Color.Empty
    End Function

    ''' <summary>
    ''' Uses the same candidates as the filter lookup, but with Empty first and FilterPanel third.
    ''' Alpha is dropped from the winner.
    ''' </summary>
    Private Function ReturnTVFilesBackColor() As Color
        If tvFiles Is Nothing OrElse tvFiles.IsDisposed Then Return Color.Empty

        Dim candidates As Color() = {
            tvFiles.Appearance.Empty.BackColor,
            tvFiles.Appearance.Row.BackColor,
            tvFiles.Appearance.FilterPanel.BackColor,
            tvFiles.BackColor
        }

        For Each candidate In candidates
            If IsUsableColor(candidate) AndAlso candidate <> Color.Transparent Then
                Return Color.FromArgb(candidate.R, candidate.G, candidate.B)
            End If
        Next

        Return Color.Empty
    End Function

    Private Function LinkingFieldForeColor() As Color
        Return ReadableForeColor(LinkingTableBackColor())
    End Function

    ''' <summary>
    ''' Hover and linked fields both use the system highlight color rather than a skin color.
    ''' </summary>
    Private Function LinkingFieldHoverBackColor() As Color
        Return SystemColors.Highlight
    End Function

    Private Function LinkingFieldHoverForeColor() As Color
        Return ReadableForeColor(LinkingFieldHoverBackColor())
    End Function

    Private Function LinkingFieldLinkedBackColor() As Color
        Return SystemColors.Highlight
    End Function

    ''' <summary>
    ''' Rejects Color.Empty and any fully transparent color, which includes Color.Transparent.
    ''' </summary>
    Private Function IsUsableColor(candidate As Color) As Boolean
        Return candidate <> Color.Empty AndAlso candidate.A > 0
    End Function

    ''' <summary>
    ''' Weighted luminance on a 0 to 255 scale, with unusable surfaces getting the system text
    ''' color. A surface of (0,120,215) gives 94.95, so it gets white text, and (240,240,240) gives
    ''' 240, so it gets black.
    ''' </summary>
    Private Function ReadableForeColor(surfaceColor As Color) As Color
        If Not IsUsableColor(surfaceColor) Then Return SystemColors.ControlText

        Dim brightness = ((surfaceColor.R * 299) + (surfaceColor.G * 587) + (surfaceColor.B * 114)) / 1000
        Return If(brightness < 140, Color.White, Color.Black)
    End Function

    ''' <summary>
    ''' A drop on a label in the same list as the drag start does nothing, and list names are
    ''' compared without regard to case. Otherwise the target is recorded and the VDM join menu
    ''' opens at the cursor.
    ''' </summary>
    Private Sub GLDragDrop(sender As LabelControl, e As DragEventArgs)
        Dim ParentList = CType(sender.Parent, ListBox)
        If ParentList.Name = StartControl.Parent.Name Then
            Exit Sub
        End If
        EndControl = sender

        If StartControl.Parent.Name <> EndControl.Parent.Name Then

            Dim Menu = CreateLinkingJoinMenu(
                Sub(senderObject, eventArgs) VDMJoinEqual(),
                Sub(senderObject, eventArgs) VDMJoinEqualExplicit(),
                Sub(senderObject, eventArgs) VDMJoinFullOuter(),
                Sub(senderObject, eventArgs) VDMJoinLeftOuter(),
                Sub(senderObject, eventArgs) VDMJoinRightOuter())
            Menu.Show(MousePosition)

        End If

    End Sub

    ''' <summary>
    ''' Works the same as GLDragDrop, but the menu items call the VoV join routines.
    ''' </summary>
    Private Sub VoVDragDrop(sender As LabelControl, e As DragEventArgs)
        Dim ParentList = CType(sender.Parent, ListBox)
        If ParentList.Name = StartControl.Parent.Name Then
            Exit Sub
        End If
        EndControl = sender

        If StartControl.Parent.Name <> EndControl.Parent.Name Then

            Dim Menu = CreateLinkingJoinMenu(
                Sub(senderObject, eventArgs) VoVJoinEqual(),
                Sub(senderObject, eventArgs) VoVJoinEqualExplicit(),
                Sub(senderObject, eventArgs) VoVJoinFullOuter(),
                Sub(senderObject, eventArgs) VoVJoinLeftOuter(),
                Sub(senderObject, eventArgs) VoVJoinRightOuter())
            Menu.Show(MousePosition)

        End If

    End Sub


    ''' <summary>
    ''' Builds the five join choices, with a separator after the implicit one. Each linkType key
    ''' ("Implicit", "Equal", "Full", "Left", "Right") selects the swatch color through
    ''' LinkingJoinColor. Disposal is deferred through BeginInvoke, so it does not run inside the
    ''' menu's own Closed event.
    ''' </summary>
    Private Function CreateLinkingJoinMenu(implicitHandler As EventHandler, equalHandler As EventHandler, fullHandler As EventHandler, leftHandler As EventHandler, rightHandler As EventHandler) As ContextMenuStrip
        Dim menu As New ContextMenuStrip
        ' Each menu is shown once, so it and its swatches are disposed once it closes.
        AddHandler menu.Closed, Sub(s, a) BeginInvoke(New MethodInvoker(Sub() DisposeLinkingJoinMenu(menu)))
        menu.Items.Add(CreateLinkingJoinMenuItem("Equal (=) - Implicit", "Implicit", implicitHandler))
        menu.Items.Add(New ToolStripSeparator)
        menu.Items.Add(CreateLinkingJoinMenuItem("Equal (JOIN) - Explicit", "Equal", equalHandler))
        menu.Items.Add(CreateLinkingJoinMenuItem("Full", "Full", fullHandler))
        menu.Items.Add(CreateLinkingJoinMenuItem("Left", "Left", leftHandler))
        menu.Items.Add(CreateLinkingJoinMenuItem("Right", "Right", rightHandler))
        Return menu
    End Function

    ''' <summary>
    ''' Detaches and disposes each swatch bitmap explicitly, since these images are created per
    ''' menu, and then disposes the menu.
    ''' </summary>
    Private Sub DisposeLinkingJoinMenu(menu As ContextMenuStrip)
        For Each item As ToolStripItem In menu.Items
            If item.Image IsNot Nothing Then
                Dim swatch = item.Image
                item.Image = Nothing
                swatch.Dispose()
            End If
        Next
        menu.Dispose()
    End Sub

    ''' <summary>
    ''' ImageScaling None keeps the swatch at the DPI size it was drawn at. A null handler leaves
    ''' the item clickable with no effect.
    ''' </summary>
    Private Function CreateLinkingJoinMenuItem(itemText As String, linkType As String, handler As EventHandler) As ToolStripMenuItem
        Dim item As New ToolStripMenuItem(itemText)
        item.Image = CreateLinkingJoinMenuSwatch(LinkingJoinColor(linkType))
        item.ImageScaling = ToolStripItemImageScaling.None

        If handler IsNot Nothing Then
            AddHandler item.Click, handler
        End If

        Return item
    End Function

    ''' <summary>
    ''' Draws a filled square with a darker one-pixel border. At 14 px, the fill covers (1,1) to
    ''' (12,12), and the border rectangle 0..13 frames it.
    ''' </summary>
    Private Function CreateLinkingJoinMenuSwatch(swatchColor As Color) As Bitmap
        Dim swatchSize As Integer = DpiPx(14, Me)
        Dim swatch As New Bitmap(swatchSize, swatchSize)

        Using swatchGraphics = Graphics.FromImage(swatch)
            swatchGraphics.Clear(Color.Transparent)

            Using fillBrush As New SolidBrush(swatchColor)
                swatchGraphics.FillRectangle(fillBrush, New Rectangle(1, 1, swatchSize - 2, swatchSize - 2))
            End Using

            Using borderPen As New Pen(ControlPaint.Dark(swatchColor), 1)
                swatchGraphics.DrawRectangle(borderPen, New Rectangle(0, 0, swatchSize - 1, swatchSize - 1))
            End Using
        End Using

        Return swatch
    End Function

End Class
