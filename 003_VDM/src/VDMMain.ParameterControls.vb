' Builds the on-screen editor for one view parameter inside ParameterScrollableControl, choosing
' the control set from the parameter's Type: a combo box, a text box, a memo box with a browse
' button, a dual-list picker for IN-style parameters, or a date/time picker. Each editor is named
' after the parameter with question marks removed, then sized and centred from the widths of the
' panel's containers and scaled by widthscale and heightscale. Single-value editors take their
' starting value from Value, falling back to DefaultValue, and their caption from Description,
' falling back to the name. The IN layouts wire their buttons to handlers elsewhere in the class,
' choosing bound or unbound handlers by the Dynamic flag. Option Compare Text makes every string
' Select Case here case-insensitive, so a Type of "combobox" still matches "Combobox".
Option Compare Text

Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports DevExpress.Utils
Imports DevExpress.Utils.Win
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base.ViewInfo
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraReports.Expressions
Imports DevExpress.XtraReports.UI

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Adds the controls for Parameter to ParameterScrollableControl and keeps no reference to
    ''' them, so afterwards they can be reached only through the panel's control tree by the names
    ''' set below. A Type not listed in the Select Case adds nothing. Each single-value editor and
    ''' its label are added to the panel before being positioned, because the centring formula walks
    ''' up the Parent chain three levels.
    ''' </summary>
    Private Sub CreateParameter(Parameter As ViewParameter)
        ' An exception in any branch ends setup for this parameter without being reported;
        ' controls already added to the panel before the failure stay there, partly configured.
        Try
            ' The comparison ignores case because of Option Compare Text; an unrecognised Type
            ' falls through every case and creates no control.
            Select Case Parameter.Type
                Case "Combobox"
                    Dim comboboxedit As New ComboBoxEdit
                    Dim label As New LabelControl
                    ' Both controls go into the panel before sizing because the Location formulas
                    ' read comboboxedit.Parent.Parent.Parent, which is Nothing until the control
                    ' sits in the panel; the resulting NullReferenceException would be swallowed
                    ' by the outer Catch and leave an unplaced editor.
                    ParameterScrollableControl.Controls.Add(comboboxedit)
                    ParameterScrollableControl.Controls.Add(label)
                    ApplyPreviewParameterEditorFont(comboboxedit, False)
                    ApplyPreviewParameterLabelFont(label, True)
                    ' The control name is the parameter name with every question mark removed,
                    ' e.g. "?Region?" becomes "Region"; two parameters that differ only in
                    ' question marks would produce controls with the same name.
                    comboboxedit.Name = Parameter.Name.Replace("?", "")
                    ' Width is 75% of the panel's parent width, e.g. 800 gives 800 - 200 = 600;
                    ' the Double result is rounded to an Integer on assignment.
                    comboboxedit.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                    label.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                    ' Centres the editor on the panel's grandparent (the editor's third ancestor),
                    ' e.g. an ancestor 1000 wide and an editor 600 wide give X = 500 - 300 = 200.
                    ' The vertical offset here is scaled by widthscale, while the date picker
                    ' branch scales it by heightscale.
                    comboboxedit.Location = New Point((comboboxedit.Parent.Parent.Parent.Width / 2) - (comboboxedit.Width / 2), 20 * widthscale)
                    ' The label shares the editor's X and sits 15 scaled units above it, so
                    ' caption and field line up on the left edge.
                    label.Location = New Point((comboboxedit.Parent.Parent.Parent.Width / 2) - (comboboxedit.Width / 2), 5 * widthscale)
                    ' An empty Value means no value has been supplied; only in that case is
                    ' DefaultValue considered.
                    Select Case Parameter.Value
                        Case ""
                            ' When DynamicDefaultValue is True nothing is assigned, so the editor
                            ' starts empty.
                            If Parameter.DynamicDefaultValue = False Then
                                comboboxedit.EditValue = Parameter.DefaultValue
                            End If

                        Case Else
                            ' DataType decides whether ObjectIdentifier is stripped: only String
                            ' and DateTime values have it removed, while None and any other type
                            ' are shown exactly as stored.
                            Select Case Parameter.DataType
                                Case "None"
                                    comboboxedit.EditValue = Parameter.Value
                                Case "String"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        ' String.Replace is ordinal and removes every occurrence,
                                        ' not only a leading and trailing one: with identifier "'"
                                        ' the value "'North'" shows as "North", but "'O''Brien'"
                                        ' shows as "OBrien". Unlike the Select Case tests, this
                                        ' removal is case-sensitive.
                                        comboboxedit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        comboboxedit.EditValue = Parameter.Value
                                    End If

                                Case "DateTime"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        ' Date values wrapped in the identifier are unwrapped the
                                        ' same way as strings before being shown.
                                        comboboxedit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        comboboxedit.EditValue = Parameter.Value
                                    End If

                                Case Else
                                    comboboxedit.EditValue = Parameter.Value
                            End Select

                    End Select
                    ' An empty Description falls back to the parameter name without question
                    ' marks, the same text used for the control name.
                    Select Case Parameter.Description
                        Case ""
                            label.Text = Parameter.Name.Replace("?", "")
                        Case Else
                            label.Text = Parameter.Description
                    End Select
                    ' A static parameter fills the drop-down from ValueList in list order, using
                    ' each entry's Value only, so descriptions never appear in the combo box; a
                    ' dynamic parameter gets no items here.
                    Select Case Parameter.Dynamic
                        Case False
                            ' ValueList must be set for a static parameter; if it is Nothing,
                            ' Count throws and the outer Catch ends setup with the empty combo box
                            ' already placed.
                            For i As Integer = 0 To Parameter.ValueList.Count - 1
                                comboboxedit.Properties.Items.Add(Parameter.ValueList(i).Value)
                            Next
                        Case True
                    End Select

                ' Free-text entry with the same layout, value and caption rules as the combo box
                ' but no item list.
                Case "Value"

                    ' This inner Try catches failures in the text box setup itself, so they never
                    ' reach the outer handler.
                    Try
                        Dim Edit As New TextEdit
                        Dim label As New LabelControl
                        ParameterScrollableControl.Controls.Add(Edit)
                        ParameterScrollableControl.Controls.Add(label)
                        ApplyPreviewParameterEditorFont(Edit, False)
                        ApplyPreviewParameterLabelFont(label, True)
                        Edit.Name = Parameter.Name.Replace("?", "")
                        Edit.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                        label.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                        ' Same centring as the combo box; the Parent chain is valid only because
                        ' Edit was added to the panel just above.
                        Edit.Location = New Point((Edit.Parent.Parent.Parent.Width / 2) - (Edit.Width / 2), 20 * widthscale)
                        label.Location = New Point((Edit.Parent.Parent.Parent.Width / 2) - (Edit.Width / 2), 5 * widthscale)
                        ' Value selection matches the combo box branch: empty Value uses a fixed
                        ' DefaultValue, otherwise String and DateTime values have ObjectIdentifier
                        ' stripped.
                        Select Case Parameter.Value
                            Case ""
                                If Parameter.DynamicDefaultValue = False Then
                                    Edit.EditValue = Parameter.DefaultValue
                                End If

                            Case Else
                                Select Case Parameter.DataType
                                    Case "None"
                                        Edit.EditValue = Parameter.Value
                                    Case "String"
                                        If Parameter.ObjectIdentifier <> "" Then
                                            Edit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                        Else
                                            Edit.EditValue = Parameter.Value
                                        End If

                                    Case "DateTime"
                                        If Parameter.ObjectIdentifier <> "" Then
                                            Edit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                        Else
                                            Edit.EditValue = Parameter.Value
                                        End If

                                    Case Else
                                        Edit.EditValue = Parameter.Value
                                End Select

                        End Select
                        Select Case Parameter.Description
                            Case ""
                                label.Text = Parameter.Name.Replace("?", "")
                            Case Else
                                label.Text = Parameter.Description
                        End Select

                    Catch ex As Exception

                    End Try

                ' A one-line memo editor with a ".." button to its right whose Click goes to
                ' BtnClick; the button is named "Btn" plus the editor's name, so the pair can be
                ' matched by name.
                Case "Open Dialog"
                    Dim Edit As New MemoEdit
                    Dim label As New LabelControl
                    ' A fresh TextEdit is created only to read its default height, so the MemoEdit
                    ' starts no taller than the single-line editors in the other branches.
                    Dim BaseTextEdit As New TextEdit
                    Edit.Height = BaseTextEdit.Height
                    ParameterScrollableControl.Controls.Add(Edit)
                    ParameterScrollableControl.Controls.Add(label)
                    ApplyPreviewParameterEditorFont(Edit, False)
                    ApplyPreviewParameterLabelFont(label, True)

                    Dim BtnToRemove As New SimpleButton
                    ' The button width is a fixed 20 pixels, not scaled; its height follows the
                    ' memo.
                    BtnToRemove.Width = 20
                    BtnToRemove.Height = Edit.Height
                    BtnToRemove.Text = ".."
                    ParameterScrollableControl.Controls.Add(BtnToRemove)

                    Edit.Name = Parameter.Name.Replace("?", "")
                    BtnToRemove.Name = "Btn" & Edit.Name
                    ' The memo is 50 pixels narrower than the other editors to make room for the
                    ' button: a 10 pixel gap plus the 20 pixel button, with 20 to spare. E.g. a
                    ' parent 800 wide gives 600 - 50 = 550.
                    Edit.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25) - 50
                    label.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                    ' Centring uses the reduced width, so the memo itself is centred and the
                    ' memo-plus-button pair extends 30 pixels further to the right.
                    Edit.Location = New Point((Edit.Parent.Parent.Parent.Width / 2) - (Edit.Width / 2), 20 * widthscale)
                    label.Location = New Point((Edit.Parent.Parent.Parent.Width / 2) - (Edit.Width / 2), 5 * widthscale)
                    ' The button copies the memo's position only after the memo has been placed;
                    ' doing this before the Location assignment would anchor the button to the
                    ' memo's unset position near the panel origin.
                    BtnToRemove.Top = Edit.Top
                    BtnToRemove.Left = Edit.Left + Edit.Width + 10
                    AddHandler BtnToRemove.Click, AddressOf BtnClick
                    ' Starting value follows the same Value, DefaultValue and ObjectIdentifier
                    ' rules as the other single-value editors.
                    Select Case Parameter.Value
                        Case ""
                            If Parameter.DynamicDefaultValue = False Then
                                Edit.EditValue = Parameter.DefaultValue
                            End If

                        Case Else
                            Select Case Parameter.DataType
                                Case "None"
                                    Edit.EditValue = Parameter.Value
                                Case "String"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        Edit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        Edit.EditValue = Parameter.Value
                                    End If

                                Case "DateTime"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        Edit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        Edit.EditValue = Parameter.Value
                                    End If

                                Case Else
                                    Edit.EditValue = Parameter.Value
                            End Select

                    End Select
                    Select Case Parameter.Description
                        Case ""
                            label.Text = Parameter.Name.Replace("?", "")
                        Case Else
                            label.Text = Parameter.Description
                    End Select

                ' Builds a dual-list picker inside a captioned group: a grid of available values
                ' on the left, a free-text box with its own add button above the grid, a list box
                ' of chosen values on the right, and four move buttons in a middle column. Only
                ' the group carries the parameter name; the inner controls get fixed names that
                ' are unique only within their group.
                Case "IN"
                    ' ControlX, the full width of the panel's parent, is used only to centre the
                    ' group.
                    Dim ControlX As Integer = ParameterScrollableControl.Parent.Width
                    Dim ControlX1 As Integer = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.35)
                    Dim ControlX2 As Integer = 700 * widthscale
                    Dim ControlX3 As Integer = 980 * widthscale
                    ' Group width is 65% of the parent width clamped between 700 and 980 scaled
                    ' units; with widthscale 1, a parent of 1200 gives 780, one of 2000 gives 980,
                    ' and one of 800 gives 700.
                    Dim GroupWidth As Integer = Math.Max(ControlX2, Math.Min(ControlX1, ControlX3))
                    ' Height is half the parent's height with no clamp, so both lists shrink on a
                    ' short window.
                    Dim GroupHeight As Integer = ParameterScrollableControl.Parent.Height * 0.5


                    Dim FieldsGroupControl2 As New GroupControl With {
                        .ShowCaption = True,
                        .Name = Parameter.Name.Replace("?", "")
                    }
                    FieldsGroupControl2.AppearanceCaption.Options.UseFont = True
                    ' The caption uses a bold copy of the scaled label font.
                    FieldsGroupControl2.AppearanceCaption.Font = New Font(GetScaledPreviewParameterFont(True), FontStyle.Bold)
                    Select Case Parameter.Description
                        Case ""
                            FieldsGroupControl2.Text = Parameter.Name.Replace("?", "")
                        Case Else
                            FieldsGroupControl2.Text = Parameter.Description
                    End Select
                    ' The group's position does not read its Parent chain, so it can be centred
                    ' from ControlX, unlike the single-value editors that use their third
                    ' ancestor.
                    ParameterScrollableControl.Controls.Add(FieldsGroupControl2)
                    FieldsGroupControl2.Width = GroupWidth
                    FieldsGroupControl2.Height = GroupHeight
                    ' Centred on the parent width, 1 scaled unit from the top, e.g. ControlX 1200
                    ' and width 780 give X = 600 - 390 = 210.
                    FieldsGroupControl2.Location = New Point((ControlX / 2) - (FieldsGroupControl2.Width / 2), 1 * heightscale)

                    Dim ValueListGridControl As New DevExpress.XtraGrid.GridControl
                    Dim ValueListGridView As New DevExpress.XtraGrid.Views.Grid.GridView(ValueListGridControl)
                    ValueListGridControl.MainView = ValueListGridView
                    ValueListGridControl.Font = GetScaledPreviewParameterFont(False)
                    ValueListGridView.Appearance.Row.Options.UseFont = True
                    ValueListGridView.Appearance.Row.Font = GetScaledPreviewParameterFont(False)
                    ValueListGridView.Appearance.HeaderPanel.Options.UseFont = True
                    ValueListGridView.Appearance.HeaderPanel.Font = GetScaledPreviewParameterFont(False)
                    ' The grid is read-only and ungrouped with multi-row selection, so rows can be
                    ' chosen in bulk for the move buttons but not edited, deleted or grouped.
                    ValueListGridView.OptionsView.ShowHorizontalLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowVerticalLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowGroupedColumns = False
                    ValueListGridView.OptionsView.ShowGroupPanel = False
                    ValueListGridView.OptionsView.ShowIndicator = False
                    ValueListGridView.OptionsSelection.MultiSelect = True
                    ValueListGridView.OptionsCustomization.AllowColumnMoving = False
                    ValueListGridView.OptionsCustomization.AllowGroup = False
                    ValueListGridView.OptionsBehavior.AllowAddRows = DefaultBoolean.True
                    ValueListGridView.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
                    ValueListGridView.OptionsBehavior.Editable = False
                    FieldsGroupControl2.Controls.Add(ValueListGridControl)
                    ' About a third of the group, e.g. 780 / 3.25 = 240, leaving the middle of the
                    ' group for the button column.
                    ValueListGridControl.Width = FieldsGroupControl2.Width / 3.25
                    ' The fixed name "ValueList" repeats in every IN group, so it identifies the
                    ' grid only relative to its group.
                    ValueListGridControl.Name = "ValueList"

                    ' A static parameter gets an in-memory table with Value and Description
                    ' columns built from ValueList in order, and the grid shows both columns; a
                    ' dynamic parameter gets no DataSource here, and its add buttons are wired to
                    ' the bound handlers further down.
                    Select Case Parameter.Dynamic
                        Case False
                            Dim ValueListMemoryTable As New DataTable
                            ValueListMemoryTable.Columns.Add("Value")
                            ValueListMemoryTable.Columns.Add("Description")
                            ' As in the combo box branch, ValueList must be set for a static
                            ' parameter, or Count throws and the outer Catch stops setup midway.
                            For i As Integer = 0 To Parameter.ValueList.Count - 1
                                Dim WriteRow As DataRow = ValueListMemoryTable.NewRow()
                                WriteRow(0) = Parameter.ValueList(i).Value
                                WriteRow(1) = Parameter.ValueList(i).Description
                                ValueListMemoryTable.Rows.Add(WriteRow)
                            Next
                            ValueListGridControl.DataSource = ValueListMemoryTable
                        Case True
                    End Select

                    ' Text box for typing a value by hand; the button beside it calls
                    ' AddIndividualItem.
                    Dim TextEditBox As New TextEdit
                    FieldsGroupControl2.Controls.Add(TextEditBox)
                    ApplyPreviewParameterEditorFont(TextEditBox, False)
                    ' Placed at 20,35 scaled inside the group; the grid's top is computed from
                    ' this box's position and height, so the box must be positioned first.
                    TextEditBox.Location = New Point(20 * widthscale, 35 * heightscale)
                    TextEditBox.Width = ValueListGridControl.Width
                    TextEditBox.Name = "IndividualValue"

                    Dim AddItemButton As New SimpleButton
                    ' Image slot 4 of SVGParametersImageCollection; this branch uses slots 0 to 4,
                    ' so the collection needs at least five images or the indexing throws.
                    AddItemButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                    AddItemButton.ImageOptions.SvgImageSize = New Size(18, 18)
                    FieldsGroupControl2.Controls.Add(AddItemButton)
                    AddItemButton.Width = 24 * widthscale
                    AddItemButton.Height = 20 * heightscale
                    ' Centred horizontally in the group on the text box's row.
                    AddItemButton.Location = New Point((FieldsGroupControl2.Width / 2) - (AddItemButton.Width / 2), TextEditBox.Location.Y)
                    AddHandler AddItemButton.Click, AddressOf AddIndividualItem

                    ' The grid starts 5 scaled units below the text box and stretches to 35 scaled
                    ' units above the group's bottom, e.g. a group 400 high with the grid top at
                    ' 60 gives a height of 400 - 60 - 35 = 305.
                    ValueListGridControl.Location = New Point(20 * widthscale, TextEditBox.Location.Y + TextEditBox.Height + (5 * heightscale))
                    ValueListGridControl.Height = FieldsGroupControl2.Height - ValueListGridControl.Location.Y - (35 * heightscale)


                    ' The right-hand list of chosen values takes the grid's size and top edge so
                    ' the two columns mirror each other.
                    Dim SelectedListGridControl As New DevExpress.XtraEditors.ListBoxControl
                    FieldsGroupControl2.Controls.Add(SelectedListGridControl)
                    SelectedListGridControl.Appearance.Options.UseFont = True
                    SelectedListGridControl.Appearance.Font = GetScaledPreviewParameterFont(False)
                    SelectedListGridControl.Width = ValueListGridControl.Width
                    SelectedListGridControl.Height = ValueListGridControl.Height

                    ' Right-aligned with a 20 scaled unit margin, mirroring the grid's left
                    ' margin: a group 780 wide and a list 240 wide give X = 780 - 240 - 20 = 520.
                    SelectedListGridControl.Location = New Point(FieldsGroupControl2.Width - SelectedListGridControl.Width - (20 * widthscale), ValueListGridControl.Location.Y)
                    SelectedListGridControl.Name = "SelectedList"
                    ' MultiExtended allows Shift and Ctrl selection, so several chosen values can
                    ' be removed in one click.
                    SelectedListGridControl.SelectionMode = SelectionMode.MultiExtended


                    ' The four move buttons share a centred X of half the group width minus half a
                    ' button, e.g. 390 - 12 = 378 at widthscale 1. Add and AddAll sit 25 and 55
                    ' units below the grid top.
                    Dim Add As New SimpleButton
                    Add.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                    FieldsGroupControl2.Controls.Add(Add)
                    Add.Width = 24 * widthscale
                    Add.Height = 24 * heightscale
                    Add.Location = New Point((FieldsGroupControl2.Width / 2) - (Add.Width / 2), ValueListGridControl.Location.Y + (25 * heightscale))
                    ' Dynamic picks the handler that moves rows: the Bound variants for a dynamic
                    ' parameter and the plain ones for a static parameter.
                    Select Case Parameter.Dynamic
                        Case True
                            AddHandler Add.Click, AddressOf AddListBoxItemBound
                        Case Else
                            AddHandler Add.Click, AddressOf AddListBoxItem
                    End Select

                    ' Moves every available value at once; it follows the same bound or plain
                    ' split as Add.
                    Dim AddAll As New SimpleButton
                    AddAll.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                    FieldsGroupControl2.Controls.Add(AddAll)
                    AddAll.Width = 24 * widthscale
                    AddAll.Height = 24 * heightscale
                    AddAll.Location = New Point((FieldsGroupControl2.Width / 2) - (AddAll.Width / 2), ValueListGridControl.Location.Y + (55 * heightscale))
                    Select Case Parameter.Dynamic
                        Case True
                            AddHandler AddAll.Click, AddressOf AddAllListBoxItemBound
                        Case Else
                            AddHandler AddAll.Click, AddressOf AddAllListBoxItem
                    End Select

                    ' Remove and RemoveAll use the same handlers whether or not the parameter is
                    ' dynamic.
                    Dim Remove As New SimpleButton
                    Remove.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                    FieldsGroupControl2.Controls.Add(Remove)
                    Remove.Width = 24 * widthscale
                    Remove.Height = 24 * heightscale
                    ' Remove and RemoveAll are measured up from the grid bottom, 50 and 80 units,
                    ' so they stay low whatever the group height; on a group whose grid is under
                    ' about 130 units tall they overlap the add buttons.
                    Remove.Location = New Point((FieldsGroupControl2.Width / 2) - (Remove.Width / 2), ValueListGridControl.Location.Y + (ValueListGridControl.Height) - (50 * heightscale))
                    AddHandler Remove.Click, AddressOf RemoveListboxItem


                    Dim RemoveAll As New SimpleButton
                    RemoveAll.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                    FieldsGroupControl2.Controls.Add(RemoveAll)
                    RemoveAll.Width = 24 * widthscale
                    RemoveAll.Height = 24 * heightscale
                    RemoveAll.Location = New Point((FieldsGroupControl2.Width / 2) - (RemoveAll.Width / 2), ValueListGridControl.Location.Y + ValueListGridControl.Height - (80 * heightscale))
                    AddHandler RemoveAll.Click, AddressOf RemoveAllListboxItem

                ' Builds exactly the same controls, names, sizes and handlers as the IN case;
                ' nothing in this method tells the two apart, so a layout change to one must be
                ' repeated in the other.
                Case "IN No Parenthesis"
                    Dim ControlX As Integer = ParameterScrollableControl.Parent.Width
                    Dim ControlX1 As Integer = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.35)
                    Dim ControlX2 As Integer = 700 * widthscale
                    Dim ControlX3 As Integer = 980 * widthscale
                    ' Same width clamp as IN: 65% of the parent width held between 700 and 980
                    ' scaled units.
                    Dim GroupWidth As Integer = Math.Max(ControlX2, Math.Min(ControlX1, ControlX3))
                    Dim GroupHeight As Integer = ParameterScrollableControl.Parent.Height * 0.5
                    Dim FieldsGroupControl2 As New GroupControl With {
                        .ShowCaption = True,
                        .Name = Parameter.Name.Replace("?", "")
                    }
                    FieldsGroupControl2.AppearanceCaption.Options.UseFont = True
                    FieldsGroupControl2.AppearanceCaption.Font = New Font(GetScaledPreviewParameterFont(True), FontStyle.Bold)
                    Select Case Parameter.Description
                        Case ""
                            FieldsGroupControl2.Text = Parameter.Name.Replace("?", "")
                        Case Else
                            FieldsGroupControl2.Text = Parameter.Description
                    End Select
                    ParameterScrollableControl.Controls.Add(FieldsGroupControl2)
                    FieldsGroupControl2.Width = GroupWidth
                    FieldsGroupControl2.Height = GroupHeight
                    FieldsGroupControl2.Location = New Point((ControlX / 2) - (FieldsGroupControl2.Width / 2), 1 * heightscale)

                    ' Available-values grid with the same read-only, multi-select settings and
                    ' fixed "ValueList" name as in the IN case.
                    Dim ValueListGridControl As New DevExpress.XtraGrid.GridControl
                    Dim ValueListGridView As New DevExpress.XtraGrid.Views.Grid.GridView(ValueListGridControl)

                    ValueListGridControl.MainView = ValueListGridView
                    ValueListGridControl.Font = GetScaledPreviewParameterFont(False)
                    ValueListGridView.Appearance.Row.Options.UseFont = True
                    ValueListGridView.Appearance.Row.Font = GetScaledPreviewParameterFont(False)
                    ValueListGridView.Appearance.HeaderPanel.Options.UseFont = True
                    ValueListGridView.Appearance.HeaderPanel.Font = GetScaledPreviewParameterFont(False)
                    ValueListGridView.OptionsView.ShowHorizontalLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowVerticalLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
                    ValueListGridView.OptionsView.ShowGroupedColumns = False
                    ValueListGridView.OptionsView.ShowGroupPanel = False
                    ValueListGridView.OptionsView.ShowIndicator = False
                    ValueListGridView.OptionsSelection.MultiSelect = True
                    ValueListGridView.OptionsCustomization.AllowColumnMoving = False
                    ValueListGridView.OptionsCustomization.AllowGroup = False
                    ValueListGridView.OptionsBehavior.AllowAddRows = DefaultBoolean.True
                    ValueListGridView.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
                    ValueListGridView.OptionsBehavior.Editable = False
                    FieldsGroupControl2.Controls.Add(ValueListGridControl)
                    ValueListGridControl.Width = FieldsGroupControl2.Width / 3.25
                    ValueListGridControl.Name = "ValueList"

                    ' Static values come from ValueList through an in-memory table; dynamic
                    ' parameters get no DataSource here.
                    Select Case Parameter.Dynamic
                        Case False
                            Dim ValueListMemoryTable As New DataTable
                            ValueListMemoryTable.Columns.Add("Value")
                            ValueListMemoryTable.Columns.Add("Description")
                            For i As Integer = 0 To Parameter.ValueList.Count - 1
                                Dim WriteRow As DataRow = ValueListMemoryTable.NewRow()
                                WriteRow(0) = Parameter.ValueList(i).Value
                                WriteRow(1) = Parameter.ValueList(i).Description
                                ValueListMemoryTable.Rows.Add(WriteRow)
                            Next
                            ValueListGridControl.DataSource = ValueListMemoryTable
                        Case True
                    End Select

                    ' Free-text box above the grid, as in the IN case; its top and height set
                    ' where the grid starts.
                    Dim TextEditBox As New TextEdit
                    FieldsGroupControl2.Controls.Add(TextEditBox)
                    ApplyPreviewParameterEditorFont(TextEditBox, False)
                    TextEditBox.Location = New Point(20 * widthscale, 35 * heightscale)
                    TextEditBox.Width = ValueListGridControl.Width
                    TextEditBox.Name = "IndividualValue"

                    Dim AddItemButton As New SimpleButton
                    AddItemButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                    AddItemButton.ImageOptions.SvgImageSize = New Size(18, 18)
                    FieldsGroupControl2.Controls.Add(AddItemButton)
                    AddItemButton.Width = 24 * widthscale
                    AddItemButton.Height = 20 * heightscale
                    AddItemButton.Location = New Point((FieldsGroupControl2.Width / 2) - (AddItemButton.Width / 2), TextEditBox.Location.Y)
                    AddHandler AddItemButton.Click, AddressOf AddIndividualItem

                    ' The grid fills from 5 units under the text box to 35 units above the group's
                    ' bottom.
                    ValueListGridControl.Location = New Point(20 * widthscale, TextEditBox.Location.Y + TextEditBox.Height + (5 * heightscale))
                    ValueListGridControl.Height = FieldsGroupControl2.Height - ValueListGridControl.Location.Y - (35 * heightscale)

                    ' Chosen-values list, mirrored on the right with the grid's size and top edge.
                    Dim SelectedListGridControl As New DevExpress.XtraEditors.ListBoxControl
                    FieldsGroupControl2.Controls.Add(SelectedListGridControl)
                    SelectedListGridControl.Appearance.Options.UseFont = True
                    SelectedListGridControl.Appearance.Font = GetScaledPreviewParameterFont(False)
                    SelectedListGridControl.Width = ValueListGridControl.Width
                    SelectedListGridControl.Height = ValueListGridControl.Height
                    SelectedListGridControl.Location = New Point(FieldsGroupControl2.Width - SelectedListGridControl.Width - (20 * widthscale), ValueListGridControl.Location.Y)
                    SelectedListGridControl.Name = "SelectedList"
                    SelectedListGridControl.SelectionMode = SelectionMode.MultiExtended

                    ' Add and AddAll switch to the Bound handlers for a dynamic parameter, as in
                    ' the IN case.
                    Dim Add As New SimpleButton
                    Add.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                    FieldsGroupControl2.Controls.Add(Add)
                    Add.Width = 24 * widthscale
                    Add.Height = 24 * heightscale
                    Add.Location = New Point((FieldsGroupControl2.Width / 2) - (Add.Width / 2), ValueListGridControl.Location.Y + (25 * heightscale))
                    Select Case Parameter.Dynamic
                        Case True
                            AddHandler Add.Click, AddressOf AddListBoxItemBound
                        Case Else
                            AddHandler Add.Click, AddressOf AddListBoxItem
                    End Select

                    Dim AddAll As New SimpleButton
                    AddAll.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                    FieldsGroupControl2.Controls.Add(AddAll)
                    AddAll.Width = 24 * widthscale
                    AddAll.Height = 24 * heightscale
                    AddAll.Location = New Point((FieldsGroupControl2.Width / 2) - (AddAll.Width / 2), ValueListGridControl.Location.Y + (55 * heightscale))
                    Select Case Parameter.Dynamic
                        Case True
                            AddHandler AddAll.Click, AddressOf AddAllListBoxItemBound
                        Case Else
                            AddHandler AddAll.Click, AddressOf AddAllListBoxItem
                    End Select

                    ' Remove buttons are placed up from the grid bottom and use the same handlers
                    ' in both modes.
                    Dim Remove As New SimpleButton
                    Remove.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                    FieldsGroupControl2.Controls.Add(Remove)
                    Remove.Width = 24 * widthscale
                    Remove.Height = 24 * heightscale
                    Remove.Location = New Point((FieldsGroupControl2.Width / 2) - (Remove.Width / 2), ValueListGridControl.Location.Y + (ValueListGridControl.Height) - (50 * heightscale))
                    AddHandler Remove.Click, AddressOf RemoveListboxItem

                    Dim RemoveAll As New SimpleButton
                    RemoveAll.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                    FieldsGroupControl2.Controls.Add(RemoveAll)
                    RemoveAll.Width = 24 * widthscale
                    RemoveAll.Height = 24 * heightscale
                    RemoveAll.Location = New Point((FieldsGroupControl2.Width / 2) - (RemoveAll.Width / 2), ValueListGridControl.Location.Y + ValueListGridControl.Height - (80 * heightscale))
                    AddHandler RemoveAll.Click, AddressOf RemoveAllListboxItem

                ' Date, date-and-time or time-only picker; DateTimePickerType selects the mask,
                ' and a value other than the three listed leaves the editor's default mask in
                ' place.
                Case "Date Time Picker"
                    Dim DateEdit As New DateEdit
                    Dim label As New LabelControl
                    DateEdit.Properties.DisplayFormat.FormatType = FormatType.DateTime
                    Select Case Parameter.DateTimePickerType
                        Case "Date"
                            ' DateFormat is passed through as the mask expression unchanged.
                            DateEdit.Properties.MaskSettings.MaskExpression = Parameter.DateFormat
                        Case "Date and Time"
                            ' The date and time patterns are joined with one space, e.g.
                            ' "dd/MM/yyyy" and "HH:mm" give "dd/MM/yyyy HH:mm"; VistaEditTime adds
                            ' time editing to the drop-down.
                            DateEdit.Properties.MaskSettings.MaskExpression = Parameter.DateFormat & " " & Parameter.TimeFormat
                            DateEdit.Properties.VistaEditTime = DefaultBoolean.True
                        Case "Time"
                            ' "T" is the standard .NET long-time format specifier; calendar
                            ' editing is switched off so only the time part can be changed.
                            DateEdit.Properties.MaskSettings.MaskExpression = "T"
                            DateEdit.Properties.VistaEditTime = DefaultBoolean.True
                            DateEdit.Properties.CalendarDateEditing = False
                    End Select
                    ' Added to the panel before positioning, because the Location formulas below
                    ' walk the Parent chain.
                    ParameterScrollableControl.Controls.Add(DateEdit)
                    ParameterScrollableControl.Controls.Add(label)
                    ApplyPreviewParameterEditorFont(DateEdit, False)
                    ApplyPreviewParameterLabelFont(label, True)
                    DateEdit.Name = Parameter.Name.Replace("?", "")
                    DateEdit.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                    label.Width = ParameterScrollableControl.Parent.Width - (ParameterScrollableControl.Parent.Width * 0.25)
                    ' Same centring as the other editors, but here the vertical offsets are scaled
                    ' by heightscale; the added 0 leaves the value unchanged.
                    DateEdit.Location = New Point((DateEdit.Parent.Parent.Parent.Width / 2) - (DateEdit.Width / 2), (20 * heightscale) + 0)
                    label.Location = New Point((DateEdit.Parent.Parent.Parent.Width / 2) - (DateEdit.Width / 2), (5 * heightscale) + 0)
                    ' The stored string is assigned to the picker after the same Value,
                    ' DefaultValue and ObjectIdentifier rules as the other single-value editors.
                    Select Case Parameter.Value
                        Case ""
                            If Parameter.DynamicDefaultValue = False Then
                                DateEdit.EditValue = Parameter.DefaultValue
                            End If

                        Case Else
                            Select Case Parameter.DataType
                                Case "None"
                                    DateEdit.EditValue = Parameter.Value
                                Case "String"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        DateEdit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        DateEdit.EditValue = Parameter.Value
                                    End If

                                Case "DateTime"
                                    If Parameter.ObjectIdentifier <> "" Then
                                        DateEdit.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                    Else
                                        DateEdit.EditValue = Parameter.Value
                                    End If

                                Case Else
                                    DateEdit.EditValue = Parameter.Value
                            End Select

                    End Select
                    ' The caption falls back to the parameter name without question marks when
                    ' Description is empty.
                    Select Case Parameter.Description
                        Case ""
                            label.Text = Parameter.Name.Replace("?", "")
                        Case Else
                            label.Text = Parameter.Description
                    End Select
            End Select

        Catch ex As Exception

        End Try
    End Sub

End Class
