' Builds the input editors for one view parameter inside ParameterScrollableControl, choosing the
' editor kind from the parameter's Type string: a drop-down, a single-line text box, a memo with a
' side button, a date picker, or a grouped picker. The grouped picker is made of a grid, a text
' box, a selected-values list and a column of image buttons. Each branch follows the same order:
' create the controls, add them to a container so that Parent is set, then size and place them
' from the panel's ancestors and the VerticalResolution and HorizontalResolution factors, and
' finally load the value and caption. Button clicks go to handler methods of the same form, and
' some of those handlers are chosen by the parameter's Dynamic flag. Option Compare Text makes
' every string = test and every string Select Case here case-insensitive, so a Type of "ComboBox"
' matches "combobox".
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.Utils

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Type is checked against six names, and any other Type adds nothing. The outer Try has an
    ''' empty Catch, so a failure part-way returns silently and leaves whatever controls were
    ''' already added on the panel. Controls are only ever added, never removed. The single-editor
    ''' branches also use fixed Y offsets, so each call works on the assumption that the panel holds
    ''' only this parameter's controls.
    ''' </summary>
    Private Sub PrepareParameterControls(Parameter As ViewParameter)
        Try

            If Parameter.Type = "combobox" Then

                ' Both controls are added to the panel before any Location is computed. The X
                ' position reads DropDown.Parent.Parent.Parent, and Parent is only set once the
                ' control is in the panel's Controls collection.
                Dim DropDown As New ComboBoxEdit
                Dim LabelControl As New LabelControl
                ParameterScrollableControl.Controls.Add(DropDown)
                ParameterScrollableControl.Controls.Add(LabelControl)

                ' The control name is the parameter name with every '..' removed, so '..Region'
                ' becomes 'Region'. The label falls back to the same stripped text when no
                ' Description is set.
                DropDown.Name = Parameter.Name.Replace("..", "")
                ' Width is 75% of the panel's parent width: a parent 400 wide gives 400 - 400 *
                ' 0.25 = 300. The Double result is converted to Integer when it is assigned.
                DropDown.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                LabelControl.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                ' X centres the editor on its great-grandparent, which is the panel's grandparent,
                ' while the width came from the panel's parent. A grandparent 500 wide and an
                ' editor 300 wide give 250 - 150 = 100. The label shares that X and sits above the
                ' editor, at 5 against 20 units scaled by VerticalResolution.
                DropDown.Location = New Point((DropDown.Parent.Parent.Parent.Width / 2) - (DropDown.Width / 2), 20 * VerticalResolution)
                LabelControl.Location = New Point((DropDown.Parent.Parent.Parent.Width / 2) - (DropDown.Width / 2), 5 * VerticalResolution)

                ' An empty Value falls back to DefaultValue, unless DynamicDefaultValue is set, in
                ' which case the editor is left blank here. A non-empty Value always takes
                ' precedence over the default.
                If Parameter.Value = "" Then
                    If Not Parameter.DynamicDefaultValue Then DropDown.EditValue = Parameter.DefaultValue
                Else
                    ' For the Text and Object data types, every occurrence of ObjectIdentifier is
                    ' removed from the stored value before it is shown; with identifier ' and
                    ' value 'abc', the editor shows abc. Number and any other data type are shown
                    ' unchanged. The same mapping is repeated for the text box, memo and date
                    ' editors below.
                    Select Case Parameter.DataType
                        Case DataTypes.Number
                            DropDown.EditValue = Parameter.Value
                        Case DataTypes.Text
                            If Not Parameter.ObjectIdentifier = "" Then
                                DropDown.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                DropDown.EditValue = Parameter.Value
                            End If
                        Case DataTypes.Object
                            If Not Parameter.ObjectIdentifier = "" Then
                                DropDown.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                DropDown.EditValue = Parameter.Value
                            End If
                        Case Else
                            DropDown.EditValue = Parameter.Value
                    End Select

                End If

                ' The caption uses Description when it is non-empty, and otherwise the parameter
                ' name with '..' removed.
                If Parameter.Description = "" Then
                    LabelControl.Text = Parameter.Name.Replace("..", "")
                Else
                    LabelControl.Text = Parameter.Description
                End If

                ' A static parameter fills the drop-down from ValueList in list order, using only
                ' each entry's Value; its Description is not shown. For a Dynamic parameter no
                ' items are added here.
                If Not Parameter.Dynamic Then
                    For i As Integer = 0 To Parameter.ValueList.Count - 1
                        DropDown.Properties.Items.Add(Parameter.ValueList(i).Value)
                    Next
                End If

            ElseIf Parameter.Type = "Value" Then
                ' This branch has its own Try with an empty Catch, so an error while building it
                ' is swallowed here and never reaches the outer Catch. Controls added before the
                ' error stay on the panel.
                Try

                    ' Layout, value loading and caption here match the drop-down branch exactly,
                    ' with a TextEdit in place of the ComboBoxEdit and no item list.
                    Dim InputTextBox As New DevExpress.XtraEditors.TextEdit
                    Dim LabelControl As New DevExpress.XtraEditors.LabelControl

                    ParameterScrollableControl.Controls.Add(InputTextBox)
                    ParameterScrollableControl.Controls.Add(LabelControl)

                    InputTextBox.Name = Parameter.Name.Replace("..", "")
                    InputTextBox.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                    LabelControl.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                    InputTextBox.Location = New Point((InputTextBox.Parent.Parent.Parent.Width / 2) - (InputTextBox.Width / 2), 20 * VerticalResolution)
                    LabelControl.Location = New Point((InputTextBox.Parent.Parent.Parent.Width / 2) - (InputTextBox.Width / 2), 5 * VerticalResolution)

                    If Parameter.Value = "" Then
                        If Not Parameter.DynamicDefaultValue Then InputTextBox.EditValue = Parameter.DefaultValue
                    Else
                        Select Case Parameter.DataType
                            Case DataTypes.Number
                                InputTextBox.EditValue = Parameter.Value
                            Case DataTypes.Text
                                If Not Parameter.ObjectIdentifier = "" Then
                                    InputTextBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                Else
                                    InputTextBox.EditValue = Parameter.Value
                                End If
                            Case DataTypes.Object
                                If Not Parameter.ObjectIdentifier = "" Then
                                    InputTextBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                Else
                                    InputTextBox.EditValue = Parameter.Value
                                End If
                            Case Else
                                InputTextBox.EditValue = Parameter.Value
                        End Select
                    End If

                    If Parameter.Description = "" Then
                        LabelControl.Text = Parameter.Name.Replace("..", "")
                    Else
                        LabelControl.Text = Parameter.Description
                    End If
                Catch ex As Exception

                End Try


            ElseIf Parameter.Type = "textarea" Then
                Dim InputTextArea As New DevExpress.XtraEditors.MemoEdit
                Dim LabelControl As New DevExpress.XtraEditors.LabelControl
                ' This TextEdit is never added to any container. It is created only so that its
                ' default Height can be copied, which makes the memo start at single-line height.
                Dim TextBox As New DevExpress.XtraEditors.TextEdit
                InputTextArea.Height = TextBox.Height

                ParameterScrollableControl.Controls.Add(InputTextArea)
                ParameterScrollableControl.Controls.Add(LabelControl)
                ' The '...' button is 20 wide and matches the memo's height. Its clicks go to
                ' SUBBUT_Click, and its name is 'btn' plus the memo's name, for example
                ' 'btnRegion'.
                Dim butSUBBUT = New DevExpress.XtraEditors.SimpleButton
                butSUBBUT.Width = 20
                butSUBBUT.Height = InputTextArea.Height
                butSUBBUT.Text = "..."
                ParameterScrollableControl.Controls.Add(butSUBBUT)

                InputTextArea.Name = Parameter.Name.Replace("..", "")
                butSUBBUT.Name = "btn" & InputTextArea.Name
                ' The memo is 50 narrower than the other single editors, which leaves room for the
                ' button: a parent 400 wide gives 300 - 50 = 250.
                InputTextArea.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25 - 50
                LabelControl.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                InputTextArea.Location = New Point((InputTextArea.Parent.Parent.Parent.Width / 2) - (InputTextArea.Width / 2), 20 * VerticalResolution)
                LabelControl.Location = New Point((InputTextArea.Parent.Parent.Parent.Width / 2) - (InputTextArea.Width / 2), 5 * VerticalResolution)
                ' The button is placed only after the memo has its final Location, so it can copy
                ' the memo's Top. It sits 10 to the right of the memo's right edge: a memo at Left
                ' 100 with width 250 puts the button at Left 360.
                butSUBBUT.Top = InputTextArea.Top
                butSUBBUT.Left = InputTextArea.Left + InputTextArea.Width + 10
                AddHandler butSUBBUT.Click, AddressOf SUBBUT_Click

                If Parameter.Value = "" Then
                    If Not Parameter.DynamicDefaultValue Then InputTextArea.EditValue = Parameter.DefaultValue
                Else
                    Select Case Parameter.DataType
                        Case DataTypes.Number
                            InputTextArea.EditValue = Parameter.Value
                        Case DataTypes.Text
                            If Not Parameter.ObjectIdentifier = "" Then
                                InputTextArea.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                InputTextArea.EditValue = Parameter.Value
                            End If
                        Case DataTypes.Object
                            If Not Parameter.ObjectIdentifier = "" Then
                                InputTextArea.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                InputTextArea.EditValue = Parameter.Value
                            End If
                        Case Else
                            InputTextArea.EditValue = Parameter.Value
                    End Select
                End If

                If Parameter.Description = "" Then
                    LabelControl.Text = Parameter.Name.Replace("..", "")
                Else
                    LabelControl.Text = Parameter.Description
                End If
            ElseIf Parameter.Type = "multiselect_combobox" Then

                ' The grouped picker is a captioned GroupControl. From left to right it holds a
                ' text box above a value grid, a centred column of image buttons, and a
                ' 'SelectedValues' list.
                Dim DXGroup As GroupControl
                Dim DXGroupGridControl As DevExpress.XtraGrid.GridControl
                Dim DXGroupGridView As DevExpress.XtraGrid.Views.Grid.GridView

                DXGroup = New GroupControl
                ' The group is 75% of the panel parent's width and half of its height, so a parent
                ' 800 x 600 gives a 600 x 300 group.
                DXGroup.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                DXGroup.Height = ParameterScrollableControl.Parent.Height / 2
                DXGroup.ShowCaption = True
                DXGroup.Name = Parameter.Name.Replace("..", "")
                With DXGroup
                    If Parameter.Description = "" Then
                        .Text = Parameter.Name.Replace("..", "")
                    Else
                        .Text = Parameter.Description
                    End If
                End With
                ParameterScrollableControl.Controls.Add(DXGroup)
                ' Location is set after the Add, for the same Parent reason as in the other
                ' branches. Unlike the single editors, this Y offset is scaled by
                ' HorizontalResolution.
                DXGroup.Location = New Point((DXGroup.Parent.Parent.Parent.Width / 2) - (DXGroup.Width / 2), 1 * HorizontalResolution)

                ' The grid is read-only (Editable False) but allows several rows to be selected.
                ' Column moving and grouping are turned off, and grid lines, row indicator and
                ' group panel are hidden, so it acts as a pick list.
                DXGroupGridControl = New DevExpress.XtraGrid.GridControl
                DXGroupGridView = New DevExpress.XtraGrid.Views.Grid.GridView(DXGroupGridControl)
                DXGroupGridControl.MainView = DXGroupGridView
                DXGroupGridView.OptionsView.ShowHorizontalLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowVerticalLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowGroupedColumns = False
                DXGroupGridView.OptionsView.ShowGroupPanel = False
                DXGroupGridView.OptionsView.ShowIndicator = False
                DXGroupGridView.OptionsSelection.MultiSelect = True
                DXGroupGridView.OptionsCustomization.AllowColumnMoving = False
                DXGroupGridView.OptionsCustomization.AllowGroup = False
                DXGroupGridView.OptionsBehavior.AllowAddRows = DefaultBoolean.True
                DXGroupGridView.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
                DXGroupGridView.OptionsBehavior.Editable = False
                DXGroup.Controls.Add(DXGroupGridControl)
                ' Grid size comes from the panel itself, not from its parent. A panel 650 x 470
                ' gives a width of 650 / 3.25 = 200, and a height of 470 / 2.35 - 25 *
                ' HorizontalResolution = 175 when the factor is 1. The 25 taken off leaves room
                ' for the text box placed above the grid.
                DXGroupGridControl.Width = ParameterScrollableControl.Width / 3.25
                DXGroupGridControl.Height = (ParameterScrollableControl.Height / 2.35) - (25 * HorizontalResolution)
                ' The child names ValueGrid, ValueTextBox and SelectedValues are the same in every
                ' group. Only the group's Name, the stripped parameter name, tells two parameters
                ' apart.
                DXGroupGridControl.Name = "ValueGrid"
                ' A static parameter gets a two-column table (Value, Description), built from
                ' ValueList in list order and bound as the grid's DataSource. A Dynamic parameter
                ' leaves the grid unbound here.
                If Not Parameter.Dynamic Then
                    Dim DynamicTable As New System.Data.DataTable
                    Dim DynamicTableColumn As DataColumn = DynamicTable.Columns.Add("Value")
                    Dim DynamicTableDescriptionColumn As DataColumn = DynamicTable.Columns.Add("Description")
                    For i As Integer = 0 To Parameter.ValueList.Count - 1
                        Dim DynamicTableRow As DataRow = DynamicTable.NewRow()
                        DynamicTableRow(0) = Parameter.ValueList(i).Value
                        DynamicTableRow(1) = Parameter.ValueList(i).Description
                        DynamicTable.Rows.Add(DynamicTableRow)
                    Next
                    DXGroupGridControl.DataSource = DynamicTable
                End If

                Dim GridValueTextBox As New DevExpress.XtraEditors.TextEdit
                DXGroup.Controls.Add(GridValueTextBox)
                ' The text box top is half the group's height, minus half the list height, plus 5
                ' * HorizontalResolution, which is the same formula used for the list's top. With
                ' a 300-high group and a 470-high panel, both come to 150 - 100 + 5 = 55.
                GridValueTextBox.Location = New Point((20 * VerticalResolution), (DXGroup.Height / 2) - (ParameterScrollableControl.Height / 2.35 / 2) + (5 * HorizontalResolution))
                GridValueTextBox.Width = DXGroupGridControl.Width
                GridValueTextBox.Name = "ValueTextBox"

                Dim AddButton As New DevExpress.XtraEditors.SimpleButton
                ' Images are taken by index from SVGParametersImageCollection: index 4 for this
                ' add button beside the text box, then indexes 0 to 3 for the add, edit, delete
                ' and find buttons in the middle column.
                AddButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                AddButton.ImageOptions.SvgImageSize = New Size(18, 18)
                DXGroup.Controls.Add(AddButton)
                AddButton.Width = 24 * VerticalResolution
                AddButton.Height = 20 * HorizontalResolution
                ' The button is centred in the group and level with the text box's top; a 600-wide
                ' group and a 24-wide button give X 300 - 12 = 288. Its clicks go to
                ' AddButtonClick whatever the Dynamic flag is.
                AddButton.Location = New Point((DXGroup.Width / 2) - (AddButton.Width / 2), GridValueTextBox.Location.Y)
                AddHandler AddButton.Click, AddressOf AddButtonClick

                ' The grid is placed only after the text box has its Y, so it can sit 5 *
                ' HorizontalResolution below it. A text box at 55 that is 20 high puts the grid at
                ' 80.
                DXGroupGridControl.Location = New Point((20 * VerticalResolution), GridValueTextBox.Location.Y + GridValueTextBox.Height + (5 * HorizontalResolution))

                Dim GridList = New DevExpress.XtraEditors.ListBoxControl
                DXGroup.Controls.Add(GridList)
                GridList.Width = ParameterScrollableControl.Width / 3.25
                GridList.Height = ParameterScrollableControl.Height / 2.35
                ' The list is right-aligned with a margin of 20 * VerticalResolution: a group 600
                ' wide and a list 200 wide give X 600 - 200 - 20 = 380 at factor 1. MultiExtended
                ' lets several entries be selected with Shift and Ctrl.
                GridList.Location = New Point((DXGroup.Width - GridList.Width) - (20 * VerticalResolution), (DXGroup.Height / 2) - (GridList.Height / 2) + (5 * HorizontalResolution))
                GridList.Name = "SelectedValues"
                GridList.SelectionMode = SelectionMode.MultiExtended

                Dim AddButton2 = New DevExpress.XtraEditors.SimpleButton
                AddButton2.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                DXGroup.Controls.Add(AddButton2)
                AddButton2.Width = 24 * VerticalResolution
                AddButton2.Height = 24 * HorizontalResolution
                ' The middle-column Y offsets are measured from the grid's top: add at +25 and
                ' edit at +55, scaled by HorizontalResolution. For a Dynamic parameter these two
                ' buttons are wired to the Dynamic_ handlers instead of AddButtonClick2 and
                ' Edit2ButtonClick.
                AddButton2.Location = New Point((DXGroup.Width / 2) - (AddButton2.Width / 2), DXGroupGridControl.Location.Y + (25 * HorizontalResolution))
                If Parameter.Dynamic Then
                    AddHandler AddButton2.Click, AddressOf Dynamic_AddButtonClick
                Else
                    AddHandler AddButton2.Click, AddressOf AddButtonClick2
                End If

                Dim Edit2Button = New DevExpress.XtraEditors.SimpleButton
                Edit2Button.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                DXGroup.Controls.Add(Edit2Button)
                Edit2Button.Width = 24 * VerticalResolution
                Edit2Button.Height = 24 * HorizontalResolution
                Edit2Button.Location = New Point((DXGroup.Width / 2) - (Edit2Button.Width / 2), DXGroupGridControl.Location.Y + (55 * HorizontalResolution))
                If Parameter.Dynamic Then
                    AddHandler Edit2Button.Click, AddressOf Dynamic_Edit2ButtonClick
                Else
                    AddHandler Edit2Button.Click, AddressOf Edit2ButtonClick
                End If

                Dim Delete2Button = New DevExpress.XtraEditors.SimpleButton
                Delete2Button.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                DXGroup.Controls.Add(Delete2Button)
                Delete2Button.Width = 24 * VerticalResolution
                Delete2Button.Height = 24 * HorizontalResolution
                ' Delete and find are measured from the grid's bottom instead, at 50 and 80 above
                ' it. A grid at 80 that is 175 high puts delete at 205 and find at 175. These two
                ' use the same handlers for static and Dynamic parameters.
                Delete2Button.Location = New Point((DXGroup.Width / 2) - (Delete2Button.Width / 2), DXGroupGridControl.Location.Y + DXGroupGridControl.Height - (50 * HorizontalResolution))
                AddHandler Delete2Button.Click, AddressOf Delete2ButtonClick

                Dim FindButon = New DevExpress.XtraEditors.SimpleButton
                FindButon.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                DXGroup.Controls.Add(FindButon)
                FindButon.Width = 24 * VerticalResolution
                FindButon.Height = 24 * HorizontalResolution
                FindButon.Location = New Point((DXGroup.Width / 2) - (FindButon.Width / 2), DXGroupGridControl.Location.Y + DXGroupGridControl.Height - (80 * HorizontalResolution))
                AddHandler FindButon.Click, AddressOf Find2ButtonClick
            ElseIf Parameter.Type = "multiselect_textbox" Then

                Dim DXGroup As GroupControl
                Dim DXGroupGridControl As DevExpress.XtraGrid.GridControl
                Dim DXGroupGridView As DevExpress.XtraGrid.Views.Grid.GridView

                DXGroup = New GroupControl
                DXGroup.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                DXGroup.Height = ParameterScrollableControl.Parent.Height / 2
                DXGroup.ShowCaption = True
                DXGroup.Name = Parameter.Name.Replace("..", "")
                With DXGroup
                    If Parameter.Description = "" Then
                        .Text = Parameter.Name.Replace("..", "")
                    Else
                        .Text = Parameter.Description
                    End If
                End With
                ParameterScrollableControl.Controls.Add(DXGroup)
                DXGroup.Location = New Point((DXGroup.Parent.Parent.Parent.Width / 2) - (DXGroup.Width / 2), 1 * HorizontalResolution)

                DXGroupGridControl = New DevExpress.XtraGrid.GridControl
                DXGroupGridView = New DevExpress.XtraGrid.Views.Grid.GridView(DXGroupGridControl)
                DXGroupGridControl.MainView = DXGroupGridView
                DXGroupGridView.OptionsView.ShowHorizontalLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowVerticalLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
                DXGroupGridView.OptionsView.ShowGroupedColumns = False
                DXGroupGridView.OptionsView.ShowGroupPanel = False
                DXGroupGridView.OptionsView.ShowIndicator = False
                DXGroupGridView.OptionsSelection.MultiSelect = True
                DXGroupGridView.OptionsCustomization.AllowColumnMoving = False
                DXGroupGridView.OptionsCustomization.AllowGroup = False
                DXGroupGridView.OptionsBehavior.AllowAddRows = DefaultBoolean.True
                DXGroupGridView.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
                DXGroupGridView.OptionsBehavior.Editable = False
                DXGroup.Controls.Add(DXGroupGridControl)
                DXGroupGridControl.Width = ParameterScrollableControl.Width / 3.25
                DXGroupGridControl.Height = (ParameterScrollableControl.Height / 2.35) - (25 * HorizontalResolution)
                DXGroupGridControl.Name = "ValueGrid"
                If Not Parameter.Dynamic Then
                    Dim DynamicTable As New System.Data.DataTable
                    Dim DynamicTableColumn As DataColumn = DynamicTable.Columns.Add("Value")
                    Dim DynamicTableDescriptionColumn As DataColumn = DynamicTable.Columns.Add("Description")
                    For i As Integer = 0 To Parameter.ValueList.Count - 1
                        Dim DynamicTableRow As DataRow = DynamicTable.NewRow()
                        DynamicTableRow(0) = Parameter.ValueList(i).Value
                        DynamicTableRow(1) = Parameter.ValueList(i).Description
                        DynamicTable.Rows.Add(DynamicTableRow)
                    Next
                    DXGroupGridControl.DataSource = DynamicTable
                End If

                Dim GridValueTextBox As New DevExpress.XtraEditors.TextEdit
                DXGroup.Controls.Add(GridValueTextBox)
                GridValueTextBox.Location = New Point((20 * VerticalResolution), (DXGroup.Height / 2) - (ParameterScrollableControl.Height / 2.35 / 2) + (5 * HorizontalResolution))
                GridValueTextBox.Width = DXGroupGridControl.Width
                GridValueTextBox.Name = "ValueTextBox"

                Dim AddButton As New DevExpress.XtraEditors.SimpleButton
                AddButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                AddButton.ImageOptions.SvgImageSize = New Size(18, 18)
                DXGroup.Controls.Add(AddButton)
                AddButton.Width = 24 * VerticalResolution
                AddButton.Height = 20 * HorizontalResolution
                AddButton.Location = New Point((DXGroup.Width / 2) - (AddButton.Width / 2), GridValueTextBox.Location.Y)
                AddHandler AddButton.Click, AddressOf AddButtonClick

                DXGroupGridControl.Location = New Point((20 * VerticalResolution), GridValueTextBox.Location.Y + GridValueTextBox.Height + (5 * HorizontalResolution))

                Dim GridList = New DevExpress.XtraEditors.ListBoxControl
                DXGroup.Controls.Add(GridList)
                GridList.Width = ParameterScrollableControl.Width / 3.25
                GridList.Height = ParameterScrollableControl.Height / 2.35
                GridList.Location = New Point((DXGroup.Width - GridList.Width) - (20 * VerticalResolution), (DXGroup.Height / 2) - (GridList.Height / 2) + (5 * HorizontalResolution))
                GridList.Name = "SelectedValues"
                GridList.SelectionMode = SelectionMode.MultiExtended

                Dim AddButton2 = New DevExpress.XtraEditors.SimpleButton
                AddButton2.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                DXGroup.Controls.Add(AddButton2)
                AddButton2.Width = 24 * VerticalResolution
                AddButton2.Height = 24 * HorizontalResolution
                AddButton2.Location = New Point((DXGroup.Width / 2) - (AddButton2.Width / 2), DXGroupGridControl.Location.Y + (25 * HorizontalResolution))
                If Parameter.Dynamic Then
                    AddHandler AddButton2.Click, AddressOf Dynamic_AddButtonClick
                Else
                    AddHandler AddButton2.Click, AddressOf AddButtonClick2
                End If

                Dim Edit2Button = New DevExpress.XtraEditors.SimpleButton
                Edit2Button.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                DXGroup.Controls.Add(Edit2Button)
                Edit2Button.Width = 24 * VerticalResolution
                Edit2Button.Height = 24 * HorizontalResolution
                Edit2Button.Location = New Point((DXGroup.Width / 2) - (Edit2Button.Width / 2), DXGroupGridControl.Location.Y + (55 * HorizontalResolution))
                If Parameter.Dynamic Then
                    AddHandler Edit2Button.Click, AddressOf Dynamic_Edit2ButtonClick
                Else
                    AddHandler Edit2Button.Click, AddressOf Edit2ButtonClick
                End If

                Dim Delete2Button = New DevExpress.XtraEditors.SimpleButton
                Delete2Button.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                DXGroup.Controls.Add(Delete2Button)
                Delete2Button.Width = 24 * VerticalResolution
                Delete2Button.Height = 24 * HorizontalResolution
                Delete2Button.Location = New Point((DXGroup.Width / 2) - (Delete2Button.Width / 2), DXGroupGridControl.Location.Y + DXGroupGridControl.Height - (50 * HorizontalResolution))
                AddHandler Delete2Button.Click, AddressOf Delete2ButtonClick

                Dim FindButon = New DevExpress.XtraEditors.SimpleButton
                FindButon.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                DXGroup.Controls.Add(FindButon)
                FindButon.Width = 24 * VerticalResolution
                FindButon.Height = 24 * HorizontalResolution
                FindButon.Location = New Point((DXGroup.Width / 2) - (FindButon.Width / 2), DXGroupGridControl.Location.Y + DXGroupGridControl.Height - (80 * HorizontalResolution))
                AddHandler FindButon.Click, AddressOf Find2ButtonClick
            ElseIf Parameter.Type = "datetimepicker" Then
                Dim DateTimePicker As New DevExpress.XtraEditors.DateEdit
                Dim LabelControl As New DevExpress.XtraEditors.LabelControl
                DateTimePicker.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                ' The date editor always displays as DateTime, and its mask depends on
                ' DateTimePickerType. 'date' uses DateFormat. 'datetime' joins DateFormat and
                ' TimeFormat with a space and turns on time editing in the drop-down. 'monthyear'
                ' uses a fixed year-then-month-name mask with calendar date editing turned off.
                ' Any other picker type sets no mask.
                Select Case Parameter.DateTimePickerType
                    Case "date"
                        DateTimePicker.Properties.MaskSettings.MaskExpression = Parameter.DateFormat
                    Case "datetime"
                        DateTimePicker.Properties.MaskSettings.MaskExpression = Parameter.DateFormat & " " & Parameter.TimeFormat
                        DateTimePicker.Properties.VistaEditTime = DefaultBoolean.True
                    Case "monthyear"
                        DateTimePicker.Properties.MaskSettings.MaskExpression = "yyyy\ MMMM"
                        DateTimePicker.Properties.VistaEditTime = DefaultBoolean.True
                        DateTimePicker.Properties.CalendarDateEditing = False
                End Select

                ParameterScrollableControl.Controls.Add(DateTimePicker)
                ParameterScrollableControl.Controls.Add(LabelControl)

                DateTimePicker.Name = Parameter.Name.Replace("..", "")
                DateTimePicker.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                LabelControl.Width = ParameterScrollableControl.Parent.Width - ParameterScrollableControl.Parent.Width * 0.25
                ' Centring works as for the other single editors, but here the vertical offsets
                ' are scaled by HorizontalResolution rather than VerticalResolution.
                DateTimePicker.Location = New Point((DateTimePicker.Parent.Parent.Parent.Width / 2) - (DateTimePicker.Width / 2), 20 * HorizontalResolution + 0)
                LabelControl.Location = New Point((DateTimePicker.Parent.Parent.Parent.Width / 2) - (DateTimePicker.Width / 2), 5 * HorizontalResolution + 0)

                ' EditValue receives either the stored string or DefaultValue, after the same
                ' ObjectIdentifier stripping as the other editors. No date parsing is done in this
                ' method.
                If Parameter.Value = "" Then
                    If Not Parameter.DynamicDefaultValue Then
                        DateTimePicker.EditValue = Parameter.DefaultValue
                    End If
                Else
                    Select Case Parameter.DataType
                        Case DataTypes.Number
                            DateTimePicker.EditValue = Parameter.Value
                        Case DataTypes.Text
                            If Not Parameter.ObjectIdentifier = "" Then
                                DateTimePicker.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                DateTimePicker.EditValue = Parameter.Value
                            End If
                        Case DataTypes.Object
                            If Not Parameter.ObjectIdentifier = "" Then
                                DateTimePicker.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                DateTimePicker.EditValue = Parameter.Value
                            End If
                        Case Else
                            DateTimePicker.EditValue = Parameter.Value
                    End Select

                End If

                If Parameter.Description = "" Then
                    LabelControl.Text = Parameter.Name.Replace("..", "")
                Else
                    LabelControl.Text = Parameter.Description
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
