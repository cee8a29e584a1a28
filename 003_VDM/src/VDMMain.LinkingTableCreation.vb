' Builds and manages the table panels on the PanelLinking canvas and holds a few unrelated
' view-option handlers. CreateTable wraps CreateTableProc in a progress panel. CreateTableProc
' sizes and places a table's panel, either from saved bounds or from a grid slot taken from
' ReturnSequentialLinkingTableLocation. It then adds a title label, a "-FieldFilter" text box, a
' field ListBox and an "-IndexFilter" toggle button, and the helpers later find these by type and
' name suffix within the panel. Typing in a filter box queues the box in
' pendingLinkingFieldFilters, and a debounce timer applies the queued filters once typing stops.
' SetLinkingFilterText changes the text through suppressLinkingFieldFilterChanged so that the
' change is not queued again.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraSplashScreen
Imports System.Reflection

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Tables"

    ''' <summary>
    ''' Prompts for a filter value and applies it to the ListBox of the panel holding the clicked
    ''' button. A non-empty value shows SVGCollection(1) on the button and an empty value shows
    ''' SVGCollection(0), so the icon shows whether a filter is active.
    ''' </summary>
    Private Sub FilterLinkingTable(sender As Object, e As EventArgs)
        Dim FilterForm As New VDMInputBox
        FilterForm.InputQuestion = "Enter the field name to filter the table or leave empty to clear."
        FilterForm.InputType = "Filter Fields"
        FilterForm.ShowDialog()
        ' A Nothing InputValue takes the Else branch, which keeps the current filter but still
        ' refreshes the list.
        If Not FilterForm.InputValue Is Nothing Then
            Dim ltx As ListBox = ReturnLinkingFieldList(CType(sender, Control).Parent)
            If ltx Is Nothing Then
                Exit Sub
            End If
            ltx.Filter = FilterForm.InputValue
            ltx.UpdateItems()
            PanelLinking.Invalidate()

            If FilterForm.InputValue = "" Then
                CType(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(0)
            Else
                CType(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(1)
            End If
        Else
            Dim ltx As ListBox = ReturnLinkingFieldList(CType(sender, Control).Parent)
            If Not ltx Is Nothing Then
                ltx.UpdateItems()
            End If

            CType(sender, SimpleButton).ImageOptions.SvgImage = SVGCollection(1)
        End If

        ' Text filtering and the index-only view exclude each other, so the index toggle of the
        ' same panel is always reset to its off state.
        SetLinkingIndexFilterButton(CType(sender, Control).Parent, False)

    End Sub


    ''' <summary>
    ''' Toggles a panel between its full field list and the index-only list. The button's ImageIndex
    ''' is the toggle state: 9 means off, and SetLinkingIndexFilterButton changes it to 39 when on.
    ''' </summary>
    Private Sub FilterLinkingTableIndexes(sender As Object, e As EventArgs)
        Dim ltx As ListBox = ReturnLinkingFieldList(CType(sender, Control).Parent)
        If Not ltx Is Nothing Then
            ' Clears the text filter first, through the suppressed setter, so the index toggle
            ' never combines with a typed filter and no debounced apply re-imposes the old text.
            SetLinkingFilterText(CType(sender, Control).Parent, "")

            If CType(sender, SimpleButton).ImageOptions.ImageIndex = 9 Then
                SetLinkingIndexFilterButton(CType(sender, Control).Parent, True)
                ltx.UpdateItems(True)
            Else
                SetLinkingIndexFilterButton(CType(sender, Control).Parent, False)
                ltx.UpdateItems()
            End If

            PanelLinking.Invalidate()
        End If
    End Sub

    Private Sub LinkingFieldFilterChanged(sender As Object, e As EventArgs)
        Dim filterEdit As TextEdit = TryCast(sender, TextEdit)
        ' Skips programmatic changes from SetLinkingFilterText, and edits that are gone or being
        ' torn down.
        If suppressLinkingFieldFilterChanged OrElse filterEdit Is Nothing OrElse filterEdit.IsDisposed Then
            Exit Sub
        End If

        pendingLinkingFieldFilters.Add(filterEdit)
        ' Stopping and then starting restarts the countdown, so each keystroke pushes the apply
        ' back and only the pause after the last keystroke triggers it.
        linkingFieldFilterDebounceTimer.Stop()
        linkingFieldFilterDebounceTimer.Start()
    End Sub

    Private Sub LinkingFieldFilterDebounceTimer_Tick(sender As Object, e As EventArgs) Handles linkingFieldFilterDebounceTimer.Tick
        ' Stopped at once so each tick acts once; it only runs again if the code below restarts it
        ' or a new edit arrives.
        linkingFieldFilterDebounceTimer.Stop()
        If IsDisposed OrElse Disposing Then
            pendingLinkingFieldFilters.Clear()
            Exit Sub
        End If

        ' While any mouse button is held, the apply is postponed by another timer period rather
        ' than dropped, and the pending edits stay queued.
        If Control.MouseButtons <> System.Windows.Forms.MouseButtons.None Then
            linkingFieldFilterDebounceTimer.Start()
            Exit Sub
        End If

        ' Copies the queue and clears it before applying, so edits queued during an apply land in
        ' the fresh queue and the loop never walks a collection that is changing.
        Dim filterEdits As New List(Of TextEdit)(pendingLinkingFieldFilters)
        pendingLinkingFieldFilters.Clear()
        For Each filterEdit As TextEdit In filterEdits
            ApplyLinkingFieldFilter(filterEdit)
        Next
    End Sub

    Private Sub ApplyLinkingFieldFilter(filterEdit As TextEdit)
        If filterEdit Is Nothing OrElse filterEdit.IsDisposed OrElse filterEdit.Disposing Then
            Exit Sub
        End If

        ' The table panel is the text box's direct parent, as CreateTableProc builds it; a
        ' detached or disposed parent ends the apply silently.
        Dim tablePanel As Control = filterEdit.Parent
        If tablePanel Is Nothing OrElse tablePanel.IsDisposed OrElse tablePanel.Disposing Then
            Exit Sub
        End If

        Dim ltx As ListBox = ReturnLinkingFieldList(tablePanel)
        If ltx Is Nothing Then
            Exit Sub
        End If

        ' The ListBox filters on the box's current text at apply time, so a value typed during the
        ' debounce is never applied in its stale form.
        ltx.Filter = filterEdit.Text
        ltx.UpdateItems()
        SetLinkingIndexFilterButton(tablePanel, False)
        If PanelLinking IsNot Nothing AndAlso Not PanelLinking.IsDisposed Then
            PanelLinking.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first ListBox among the panel's direct children, or Nothing for a null panel or
    ''' a panel with no ListBox; nested controls are not searched.
    ''' </summary>
    Private Function ReturnLinkingFieldList(tablePanel As Control) As ListBox
        If tablePanel Is Nothing Then
            Return Nothing
        End If

        For Each ctl As Control In tablePanel.Controls
            If TypeOf ctl Is ListBox Then
                Return CType(ctl, ListBox)
            End If
        Next

        Return Nothing
    End Function

    Private Function ReturnLinkingFilterText(tablePanel As Control) As TextEdit
        If tablePanel Is Nothing Then
            Return Nothing
        End If

        For Each ctl As Control In tablePanel.Controls
            ' The suffix match is case-insensitive and finds the box that CreateTableProc names
            ' alias & "-FieldFilter"; the first match wins.
            If TypeOf ctl Is TextEdit AndAlso ctl.Name.EndsWith("-FieldFilter", StringComparison.OrdinalIgnoreCase) Then
                Return CType(ctl, TextEdit)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets a panel's filter box text without starting a debounced re-filter; the caller has to
    ''' refresh the list itself.
    ''' </summary>
    Private Sub SetLinkingFilterText(tablePanel As Control, filterValue As String)
        Dim filterEdit As TextEdit = ReturnLinkingFilterText(tablePanel)
        If filterEdit Is Nothing Then
            Exit Sub
        End If

        ' A queued edit for this box would otherwise re-apply the text that is being replaced when
        ' the timer fires, so it is removed, and the timer is stopped when nothing else is
        ' waiting.
        pendingLinkingFieldFilters.Remove(filterEdit)
        If pendingLinkingFieldFilters.Count = 0 Then
            linkingFieldFilterDebounceTimer.Stop()
        End If

        ' The flag makes LinkingFieldFilterChanged ignore the EditValueChanged raised by the
        ' assignment, and Finally clears it even if the assignment throws.
        suppressLinkingFieldFilterChanged = True
        Try
            ' Skipping an unchanged value avoids a needless EditValueChanged; with Option Compare
            ' Text this comparison ignores case, so a case-only change is not written.
            If filterEdit.Text <> filterValue Then
                filterEdit.Text = filterValue
            End If
        Finally
            suppressLinkingFieldFilterChanged = False
        End Try
    End Sub

    Private Sub SetLinkingIndexFilterButton(tablePanel As Control, indexOnly As Boolean)
        If tablePanel Is Nothing Then
            Exit Sub
        End If

        For Each ctl As Control In tablePanel.Controls
            If TypeOf ctl Is SimpleButton AndAlso ctl.Name.EndsWith("-IndexFilter", StringComparison.OrdinalIgnoreCase) Then
                Dim btn As SimpleButton = CType(ctl, SimpleButton)
                ' Index 39 marks the index-only view and 9 the full list.
                ' FilterLinkingTableIndexes reads these same numbers back as state, so they must
                ' change together. Only the first "-IndexFilter" button in the panel is updated.
                btn.ImageOptions.ImageIndex = If(indexOnly, 39, 9)
                btn.ToolTip = If(indexOnly, "Showing keys and indexed fields", "Show keys and indexed fields")
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates the Auto Arrange button lazily, hidden, on PanelControl7. Because the method exits
    ''' whenever the button already exists, the button and its Resize handler are each attached only
    ''' once.
    ''' </summary>
    Private Sub EnsureLinkingAutoArrangeButton()
        If btnAutoArrangeLinkingTables IsNot Nothing OrElse PanelControl7 Is Nothing Then
            Exit Sub
        End If

        btnAutoArrangeLinkingTables = New SimpleButton With {
            .Name = "btnAutoArrangeLinkingTables",
            .Text = "Auto Arrange",
            .Visible = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left,
            .Size = btnAddTable.Size
        }
        ' Shares btnAddTable's size and image list SVGCollection, and
        ' PositionLinkingAutoArrangeButton then sizes it to at least its own minimums.
        btnAutoArrangeLinkingTables.ImageOptions.ImageList = SVGCollection
        btnAutoArrangeLinkingTables.ImageOptions.ImageIndex = 0
        btnAutoArrangeLinkingTables.ToolTip = "Auto arrange linking tables"
        AddHandler btnAutoArrangeLinkingTables.Click, AddressOf BtnAutoArrangeLinkingTables_Click
        AddHandler PanelControl7.Resize, AddressOf PanelControl7_ResizeLinkingCommands
        PanelControl7.Controls.Add(btnAutoArrangeLinkingTables)
        PositionLinkingAutoArrangeButton()
        btnAutoArrangeLinkingTables.BringToFront()
    End Sub

    ''' <summary>
    ''' Creates the button on first use and repositions it before showing or hiding it, so it is
    ''' placed correctly even if the panel resized while it was hidden.
    ''' </summary>
    Private Sub SetLinkingAutoArrangeVisible(visible As Boolean)
        EnsureLinkingAutoArrangeButton()
        If btnAutoArrangeLinkingTables Is Nothing Then
            Exit Sub
        End If
        PositionLinkingAutoArrangeButton()
        btnAutoArrangeLinkingTables.Visible = visible
    End Sub

    Private Sub PanelControl7_ResizeLinkingCommands(sender As Object, e As EventArgs)
        PositionLinkingAutoArrangeButton()
    End Sub

    ''' <summary>
    ''' Places the button to the left of btnAddTable on the same top edge. Width is at least a
    ''' DPI-scaled 118 and height at least 23.
    ''' </summary>
    Private Sub PositionLinkingAutoArrangeButton()
        If btnAutoArrangeLinkingTables Is Nothing OrElse btnAddTable Is Nothing OrElse PanelControl7 Is Nothing Then
            Exit Sub
        End If

        Dim margin As Integer = DpiPx(8, PanelControl7)
        Dim height As Integer = Math.Max(btnAddTable.Height, DpiPx(23, PanelControl7))
        Dim width As Integer = Math.Max(btnAddTable.Width, DpiPx(118, PanelControl7))
        btnAutoArrangeLinkingTables.Size = New Size(width, height)
        ' Example: if DpiPx returns its input unchanged, with btnAddTable.Left = 500 and width
        ' 118, X = 500 - 118 - 8 = 374. The Max keeps the button at least one margin from the left
        ' edge when the panel is too narrow.
        btnAutoArrangeLinkingTables.Location = New Point(Math.Max(margin, btnAddTable.Left - btnAutoArrangeLinkingTables.Width - margin), btnAddTable.Top)
    End Sub

    ''' <summary>
    ''' The size a table receives when it has no saved bounds; ApplyInitialLinkingTableBounds and
    ''' ReserveNewLinkingTableBounds both use it.
    ''' </summary>
    Private Function DefaultLinkingTableSize() As Size
        Return New Size(230, 220)
    End Function

    ''' <summary>
    ''' Horizontal and vertical spacing between grid slots, and the amount added to
    ''' LastPanelLeftValue after a table's right edge.
    ''' </summary>
    Private Function LinkingTableGap() As Size
        Return New Size(32, 24)
    End Function

    ''' <summary>
    ''' A zero or negative width or height counts as never placed, so such a table is laid out anew
    ''' instead of restored.
    ''' </summary>
    Private Function HasSavedLinkingBounds(table As VDMTable) As Boolean
        Return table IsNot Nothing AndAlso table.Width > 0 AndAlso table.Height > 0
    End Function

    ''' <summary>
    ''' Writes the default size and the next grid slot into both the model and the panel, so the
    ''' bounds are saved with the view afterwards.
    ''' </summary>
    Private Sub ApplyInitialLinkingTableBounds(table As VDMTable, panel As Control)
        If table Is Nothing OrElse panel Is Nothing Then
            Exit Sub
        End If

        Dim defaultSize As Size = DefaultLinkingTableSize()
        table.Width = defaultSize.Width
        table.Height = defaultSize.Height
        Dim location As Point = ReturnSequentialLinkingTableLocation(table.TableAlias, New Size(table.Width, table.Height))
        table.Left = location.X
        table.Top = location.Y
        ' The panel name must equal the alias, because the duplicate check in CreateTableProc and
        ' ReturnExistingLinkingTableCount both match panels by name.
        panel.Name = table.TableAlias
        panel.Width = table.Width
        panel.Height = table.Height
        panel.Left = table.Left
        panel.Top = table.Top
        ' Example: a table at Left 10 sets LastPanelLeftValue to 10 + 230 + 32 = 272.
        GlobalVars.LastPanelLeftValue = panel.Left + panel.Width + LinkingTableGap().Width
    End Sub

    ''' <summary>
    ''' Same slot assignment as ApplyInitialLinkingTableBounds, but it updates only the model, for a
    ''' table that has no panel yet.
    ''' </summary>
    Private Sub ReserveNewLinkingTableBounds(table As VDMTable)
        If table Is Nothing Then
            Exit Sub
        End If

        Dim defaultSize As Size = DefaultLinkingTableSize()
        table.Width = defaultSize.Width
        table.Height = defaultSize.Height
        Dim location As Point = ReturnSequentialLinkingTableLocation(table.TableAlias, defaultSize)
        table.Left = location.X
        table.Top = location.Y
    End Sub

    ''' <summary>
    ''' Maps the number of other placed tables to a row-major grid slot. Columns come from the
    ''' usable width divided by the step, and the result is lowered to the count that still fits
    ''' when the table width is DPI-scaled. The slot itself is measured in unscaled steps from the
    ''' margin.
    ''' </summary>
    Private Function ReturnSequentialLinkingTableLocation(tableAlias As String, tableSize As Size) As Point
        Dim margin As Integer = ParameterLibraryDeleteMenuImageIndex
        Dim gap As Size = LinkingTableGap()
        Dim existingCount As Integer = ReturnExistingLinkingTableCount(tableAlias)
        Dim effectiveWidth As Integer = Math.Max(tableSize.Width, DpiPx(tableSize.Width, PanelLinking))
        Dim stepX As Integer = tableSize.Width + gap.Width
        Dim stepY As Integer = tableSize.Height + gap.Height
        Dim layoutWidth As Integer = ReturnLinkingTablePlacementWidth(tableSize, margin)
        ' Example, with DpiPx returning its input unchanged: a 230x220 table gives stepX 262 and
        ' stepY 244. A layoutWidth of 1000 gives floor(1032 / 262) = 3 columns. With 4 existing
        ' tables the slot is row 1, column 1, that is (margin + 262, margin + 244). Max keeps at
        ' least one column.
        Dim columns As Integer = Math.Max(1, CInt(Math.Floor(CDbl(layoutWidth + DpiPx(gap.Width, PanelLinking)) / stepX)))
        Dim widthBasedColumns As Integer = Math.Max(1, CInt(Math.Floor(CDbl(layoutWidth + DpiPx(gap.Width, PanelLinking)) / (effectiveWidth + DpiPx(gap.Width, PanelLinking)))))
        columns = Math.Min(columns, widthBasedColumns)
        ' Integer division and Mod turn the count into a slot, so the first table always goes to
        ' (margin, margin).
        Dim row As Integer = existingCount \ columns
        Dim column As Integer = existingCount Mod columns

        Return New Point(margin + column * stepX, margin + row * stepY)
    End Function

    ''' <summary>
    ''' Estimates the width that is actually visible for placing tables. It takes the smallest of
    ''' the canvas, its parent, the split panel and their on-screen intersection, then subtracts
    ''' both margins and a DPI-scaled 80 reserved for a vertical scrollbar.
    ''' </summary>
    Private Function ReturnLinkingTablePlacementWidth(tableSize As Size, margin As Integer) As Integer
        If PanelLinking Is Nothing Then
            Return tableSize.Width
        End If

        ' Uses the client width, so the canvas's own border is excluded.
        Dim availableWidth As Integer = PanelLinking.ClientSize.Width
        If PanelLinking.Parent IsNot Nothing Then
            availableWidth = Math.Min(availableWidth, PanelLinking.Parent.ClientSize.Width)
        End If

        ' Each narrowing step sits in its own Try, so a failure keeps the estimate from the
        ' earlier steps instead of aborting the placement.
        Try
            If SplitContainerControl12 IsNot Nothing AndAlso SplitContainerControl12.Panel1 IsNot Nothing Then
                availableWidth = Math.Min(availableWidth, SplitContainerControl12.Panel1.ClientSize.Width)
            End If
        Catch
        End Try

        Try
            ' Intersecting screen rectangles measures the part of the canvas actually shown, even
            ' when it is wider than its scrolled or split container. An empty intersection leaves
            ' the estimate unchanged.
            Dim visibleArea As Rectangle = PanelLinking.RectangleToScreen(PanelLinking.ClientRectangle)
            If PanelLinking.Parent IsNot Nothing Then
                visibleArea = Rectangle.Intersect(visibleArea, PanelLinking.Parent.RectangleToScreen(PanelLinking.Parent.ClientRectangle))
            End If
            If SplitContainerControl12 IsNot Nothing AndAlso SplitContainerControl12.Panel1 IsNot Nothing Then
                visibleArea = Rectangle.Intersect(visibleArea, SplitContainerControl12.Panel1.RectangleToScreen(SplitContainerControl12.Panel1.ClientRectangle))
            End If
            If Not visibleArea.IsEmpty AndAlso visibleArea.Width > 0 Then
                availableWidth = Math.Min(availableWidth, visibleArea.Width)
            End If
        Catch
        End Try

        Dim reservedVerticalScrollWidth As Integer = DpiPx(80, PanelLinking)
        ' The floor of one table width guarantees at least one column even when the window is very
        ' narrow.
        Return Math.Max(availableWidth - (margin * 2) - reservedVerticalScrollWidth, tableSize.Width)
    End Function

    Private Function ReturnExistingLinkingTableCount(tableAlias As String) As Integer
        ' Canvas panel names and view aliases are merged case-insensitively, so a table is counted
        ' once whether it has a panel, a model entry or both. The alias being placed, blank names
        ' and view tables not placed yet (no bounds) are excluded, so re-placing a table does not
        ' count itself and tables loaded without bounds take one slot each.
        Dim tableNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If PanelLinking IsNot Nothing Then
            For Each ctl As Control In PanelLinking.Controls
                If TypeOf ctl Is PanelControl AndAlso Not String.Equals(ctl.Name, tableAlias, StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(ctl.Name) Then
                    tableNames.Add(ctl.Name)
                End If
            Next
        End If

        If GlobalVars.RunInfo IsNot Nothing AndAlso GlobalVars.RunInfo.View IsNot Nothing AndAlso GlobalVars.RunInfo.View.ReportTables IsNot Nothing Then
            For Each table As VDMTable In GlobalVars.RunInfo.View.ReportTables
                If table IsNot Nothing AndAlso Not String.Equals(table.TableAlias, tableAlias, StringComparison.OrdinalIgnoreCase) AndAlso Not String.IsNullOrWhiteSpace(table.TableAlias) AndAlso HasSavedLinkingBounds(table) Then
                    tableNames.Add(table.TableAlias)
                End If
            Next
        End If

        Return tableNames.Count
    End Function

    ''' <summary>
    ''' Builds the panel for one table alias and its child controls, unless a canvas panel with that
    ''' name already exists. The order matters: the bounds are resolved first, then the panel name
    ''' is set and used for the duplicate check, then the children are added.
    ''' </summary>
    Private Sub CreateTableProc(Report As ViewInfo, TableName As String, RepopList As Boolean)
        Dim viewTable As VDMTable = Nothing
        viewTable = ReturnVDMTableByAlias(Report, TableName)

        Dim tablePanel As New PanelControl
        Dim AddPanel As Boolean
        If Not viewTable Is Nothing Then
            ' A table with saved bounds is restored as it was. Otherwise it receives the default
            ' size and the next grid slot, which are also written back into the model.
            If Not HasSavedLinkingBounds(viewTable) Then
                ApplyInitialLinkingTableBounds(viewTable, tablePanel)
            Else
                tablePanel.Name = viewTable.TableAlias
                tablePanel.Width = viewTable.Width
                tablePanel.Height = viewTable.Height
                tablePanel.Top = viewTable.Top
                tablePanel.Left = viewTable.Left
                GlobalVars.LastPanelLeftValue = tablePanel.Left + tablePanel.Width + LinkingTableGap().Width
            End If
        End If

        ' Once LastPanelLeftValue comes within one default table width of the canvas's right edge,
        ' it wraps back to 25.
        If GlobalVars.LastPanelLeftValue >= PanelLinking.Width - DefaultLinkingTableSize().Width Then
            GlobalVars.LastPanelLeftValue = 25

        End If

        Dim TableBg As Color = LinkingTableBackColor()
        ApplyLinkingTableLayout(tablePanel)

        tablePanel.Text = viewTable.TableAlias
        tablePanel.Tag = tablePanel
        tablePanel.BackColor = TableBg
        Try
            ' DoubleBuffered is protected, so it is set through reflection to reduce flicker while
            ' dragging; any failure is ignored and the panel is then drawn without it.
            GetType(PanelControl).InvokeMember("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetProperty, Nothing, tablePanel, New Object() {True})
        Catch ex As Exception

        End Try

        rc = New AdvDashResizeControl(tablePanel)

        ' AddPanel is True when a panel with this name already exists; the name comparison ignores
        ' case under Option Compare Text. In that case the new panel is never added and no child
        ' controls are built.
        For Each ctl As Control In PanelLinking.Controls
            If ctl.Name = tablePanel.Name Then
                AddPanel = True
            End If
        Next

        If Not AddPanel Then
            PanelLinking.Controls.Add(tablePanel)
            AddHandler tablePanel.MouseDown, AddressOf GLControlAction

            Dim tableLabel As New CustomLabel With {
                .AutoSize = False,
                .Text = viewTable.TableAlias,
                .Location = New Point(DpiPx(1, tablePanel), DpiPx(3, tablePanel)),
                .Enabled = False,
                .Height = DpiPx(26, tablePanel)
            }
            tableLabel.Font = New Font(tableLabel.Font.FontFamily, 10)
            tablePanel.Controls.Add(tableLabel)
            ' The width is set after the label is added, because it is taken from its parent; 40
            ' is left for the right edge, and the anchor then stretches the label with the panel.
            tableLabel.Width = Math.Max(40, tableLabel.Parent.Width - 40)
            tableLabel.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            tableLabel.Padding = New Padding(10, 0, 4, 0)
            tableLabel.Appearance.Font = New Font(tableLabel.Font, FontStyle.Bold)
            tableLabel.Appearance.Options.UseFont = True
            tableLabel.Appearance.Options.UseTextOptions = True
            tableLabel.Appearance.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
            tableLabel.Appearance.TextOptions.VAlignment = VertAlignment.Center
            tableLabel.Appearance.FontSizeDelta = 0


            ' The "-FieldFilter" suffix is what ReturnLinkingFilterText searches for, so renaming
            ' it would break clearing the filter from the index toggle.
            Dim filterEdit As New TextEdit With {
                .Name = viewTable.TableAlias & "-FieldFilter",
                .Location = New Point(DpiPx(10, tablePanel), DpiPx(32, tablePanel))
            }
            ' Takes the taller of a DPI-scaled 22 and the measured prompt height plus padding, so
            ' large fonts are not clipped.
            filterEdit.Height = Math.Max(DpiPx(22, tablePanel), System.Windows.Forms.TextRenderer.MeasureText("Filter fields", tablePanel.Font).Height + DpiPx(6, tablePanel))

            filterEdit.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
            ' Leaves room on the right for the 24-wide index button, which sits 34 from the
            ' panel's right edge.
            filterEdit.Width = Math.Max(DpiPx(40, tablePanel), tablePanel.Width - DpiPx(54, tablePanel))
            filterEdit.Properties.NullValuePrompt = "Filter fields"
            filterEdit.Properties.NullValuePromptShowForEmptyValue = True
            filterEdit.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
            filterEdit.Properties.ContextImageOptions.SvgImage = SVGCollection("Filter")
            filterEdit.Properties.ContextImageOptions.SvgImageSize = New Size(12, 12)
            ' Edits go through the debounce path: LinkingFieldFilterChanged queues the box and the
            ' timer applies it.
            AddHandler filterEdit.EditValueChanged, AddressOf LinkingFieldFilterChanged
            tablePanel.Controls.Add(filterEdit)

            GlobalVars.GraphicalLinkPanelCount = GlobalVars.GraphicalLinkPanelCount + 1

            Dim fieldList As New ListBox With {
                .Text = viewTable.TableAlias & "-Fields"
            }
            fieldList.Tag = fieldList
            fieldList.Name = viewTable.TableAlias & "-Fields"

            ' give label the hover back color after mouse enter event
            fieldList.bgEnterColor = LinkingFieldHoverBackColor()

            ' assume label color transparent after mouse leave event
            fieldList.bgLeaveColor = Color.Transparent

            ' give label the hover fore color after mouse enter event
            fieldList.txtEnterColor = LinkingFieldHoverForeColor()

            ' assume label field fore color after mouse leave event
            fieldList.txtLeaveColor = LinkingFieldForeColor()

            GetType(ListBox).InvokeMember("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.SetProperty, Nothing, fieldList, New Object() {True})

            ' add each field into ItemCollection
            Dim x As Integer
            ' A null field list is replaced with an empty one, so the loop and later code always
            ' see a list; an empty table shows an empty ListBox.
            If viewTable.Fields Is Nothing Then viewTable.Fields = New List(Of VDMField)
            For x = 0 To viewTable.Fields.Count - 1
                ' Items are added in the model's field order; filtering and the index-only view
                ' are applied later by UpdateItems.
                fieldList.ItemCollection.Add(viewTable.Fields(x), Nothing, Nothing, Nothing)
            Next x

            ' dock listbox
            fieldList.Dock = DockStyle.Fill
            fieldList.AllowDrop = True
            fieldList.ListBox_Load(fieldList)
            ' set the event handler of each label event in Me listbox

            ' call mouse down method
            AddHandler fieldList.item_Clicked, AddressOf GLMouseDown

            ' call dragenter method
            AddHandler fieldList.item_DragEnter, AddressOf GLDragEnter

            ' call mouse move method
            AddHandler fieldList.item_MouseMove, AddressOf GLMouseMove

            ' call drop method
            AddHandler fieldList.item_DragDrop, AddressOf GLDragDrop

            ' call scrolling method
            AddHandler fieldList.listbox_Scrolling, AddressOf GLScroll

            ' call scroll wheel method
            AddHandler fieldList.MouseWheel, AddressOf MouseScroll

            ' call mouse leave method
            AddHandler fieldList.item_MouseLeave, AddressOf GLMouseLeave

            ' call mouse enter method
            AddHandler fieldList.item_MouseEnter, AddressOf GLMouseEnter

            tablePanel.Controls.Add(fieldList)

            ' The "-IndexFilter" suffix is what SetLinkingIndexFilterButton searches for.
            Dim indexFilterButton As New SimpleButton With {
                .Name = viewTable.TableAlias & "-IndexFilter"
            }
            tablePanel.Controls.Add(indexFilterButton)
            indexFilterButton.Left = tablePanel.Width - DpiPx(34, tablePanel)
            indexFilterButton.Top = filterEdit.Top
            indexFilterButton.Width = DpiPx(24, tablePanel)
            indexFilterButton.Height = filterEdit.Height
            indexFilterButton.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            indexFilterButton.ImageOptions.ImageToTextAlignment = ImageAlignToText.TopCenter
            indexFilterButton.BringToFront()
            indexFilterButton.ImageOptions.ImageList = SVGCollectionDatatypes
            ' Starts at 9, the off state that FilterLinkingTableIndexes tests, so the first click
            ' turns on the index-only view.
            indexFilterButton.ImageOptions.ImageIndex = 9
            indexFilterButton.ToolTip = "Show keys and indexed fields"
            indexFilterButton.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
            AddHandler indexFilterButton.Click, AddressOf FilterLinkingTableIndexes

            ' Layout runs a second time now that all the child controls exist, and the list is
            ' refreshed so it shows items under the current layout.
            ApplyLinkingTableLayout(tablePanel)
            fieldList.UpdateItems()

            ApplyLinkingTableTheme(tablePanel)

            GlobalVars.GraphicalLinkListBoxCount = GlobalVars.GraphicalLinkListBoxCount + 1
            ' During bulk loading, repopulating the fields after each table is skipped.
            If RepopList AndAlso Not LinkingTableBulkLoading Then
                GlobalVars.RepopulateFields(Report, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Public entry point for adding one table. It marks tables as created and chooses whether
    ''' CreateTableProc runs directly or behind a progress overlay.
    ''' </summary>
    Sub CreateTable(Report As ViewInfo, TableName As String, RepopList As Boolean)
        GlobalVars.VDMReportTablesCreated = True

        ' Bulk loading skips the overlay entirely and runs CreateTableProc directly.
        If LinkingTableBulkLoading Then
            CreateTableProc(Report, TableName, RepopList)
            Exit Sub
        End If

        ' Service and task runs that are neither Web API nor web export show no UI, so they log
        ' warning 7524 and build the table without a wait form.
        If ((GlobalVars.RunInfo.ServiceProcess) = True Or (GlobalVars.RunInfo.TaskProcess = True)) AndAlso GlobalVars.RunInfo.WebAPI = False AndAlso GlobalVars.RunInfo.WebExport = False Then
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.RunInfo.View.ViewName, "Service Process, Did not show wait form(create table).  If you're seeing this warning, your view does not have the table information stored.  This likely means, the view needs to be opened, ran, and saved.", False, "", "Warning", 7524, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)

            CreateTableProc(Report, TableName, RepopList)
        Else
            ' Finally closes the overlay even if building the table throws.
            Dim progressPanel As IOverlaySplashScreenHandle = Nothing
            Try
                progressPanel = ShowProgressPanel()

                CreateTableProc(Report, TableName, RepopList)
            Finally
                CloseProgressPanel(progressPanel)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Copies the selected path into txtExportImage. FileName is cleared first and the dialog
    ''' result is not checked, so cancelling leaves the text box empty.
    ''' </summary>
    Private Sub BtnImageLookup_Click(sender As Object, e As EventArgs) Handles btnImageLookup.Click
        ofdExportImage.Filter = "Image Files |*.*"
        ofdExportImage.FileName = ""
        ofdExportImage.ShowDialog()
        txtExportImage.Text = ofdExportImage.FileName
    End Sub

    Private Sub SummaryOnlyViewToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SummaryOnlyViewToolStripMenuItem.ItemClick

        ' Checking summary-only also turns client-side grouping off in the check box, in the
        ' global settings, in the view and in the status caption. Unchecking only clears the
        ' summary-only flag and does not turn grouping back on.
        If SummaryOnlyViewToolStripMenuItem.Checked = True Then
            GlobalVars.RunInfo.View.SummaryOnlyView = True
            chkClientSideGrouping.Checked = False
            GlobalVars.VDMSettings.CSG = False
            GlobalVars.RunInfo.View.CSGrouping = False
            tssClientSideGrouping.Caption = "CSG Disabled"
        Else
            GlobalVars.RunInfo.View.SummaryOnlyView = False
        End If
    End Sub
    ''' <summary>
    ''' Switches the view to advanced filtering: it sets the flag, brings the filter statement box
    ''' to the front and disables TLFilter.
    ''' </summary>
    Private Sub AdvancedFiltering()
        GlobalVars.RunInfo.View.AdvancedFilteringOption = True
        Me.txtFilterStatement.BringToFront()
        TLFilter.Enabled = False
    End Sub

    ''' <summary>
    ''' Unchecks chkAdvFiltering and relayouts NavPageFSGS so the page reflects the change.
    ''' </summary>
    Private Sub StandardFilterToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles StandardFilterToolStripMenuItem.ItemClick

        chkAdvFiltering.Checked = False
        NavPageFSGS.PerformLayout()
    End Sub


#End Region

End Class
