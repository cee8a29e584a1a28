' Collects the settings and column layout for loading a data file into a database table: DBFile is
' edited in the property grid while GridControl1 holds the field list. Load picks a layout from
' DBFile's Template, JSONFile and Delimited flags, and the toolbar, right-click menu and Length
' cell buttons all route into InsertFieldAt and RemoveFocusedField. Once CustomizedTable is True,
' Test and Finish copy the grid's rows into DBFile.StructuredTable instead of requesting a
' recommended structure. Errors travel through GlobalVars.DataFileToTableError, which
' ShowImportStatus renders, and Option Compare Text makes = and <> string comparisons here
' case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevExpress.Utils.Svg
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors

Public Class AddDatabaseFile
    ''' <summary>
    ''' Import definition edited by the property grid; its StructuredTable holds one row per target
    ''' column, with the name in column 0 and the datatype in column 1, as EnsureGeneratedColumns
    ''' and Load's fixed-width branch write them.
    ''' </summary>
    Public DBFile As New FileTable
    ''' <summary>
    ''' When True, Load captions SimpleButton1 "Rebuild" instead of "Preview"; nothing else in this
    ''' form reads it.
    ''' </summary>
    Public Edit As Boolean
    ''' <summary>
    ''' Starts True and is cleared only by BtnFinish_Click just before it closes the form, so any
    ''' other way of closing leaves it True.
    ''' </summary>
    Public ClosedEarly As Boolean = True
    ''' <summary>
    ''' When True, Test and Finish take the column list from the grid rather than regenerating it;
    ''' it is set whenever the grid is bound to a table or a field is added or removed.
    ''' </summary>
    Public CustomizedTable As Boolean = False

    ''' <summary>
    ''' Bar manager and menu items for the field grid's right-click menu are built in code rather
    ''' than by the designer, so FormClosed disposes the manager and menu.
    ''' </summary>
    Private ReadOnly FieldContextBarManager As BarManager
    Private ReadOnly FieldContextMenu As PopupMenu
    Private ReadOnly FieldContextAdd As BarButtonItem
    Private ReadOnly FieldContextRemove As BarButtonItem
    Private ReadOnly FieldContextInsertAbove As BarButtonItem
    Private ReadOnly FieldContextInsertBelow As BarButtonItem

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        FieldContextBarManager = New BarManager() With {.Form = Me}
        FieldContextMenu = New PopupMenu(FieldContextBarManager)
        FieldContextAdd = New BarButtonItem(FieldContextBarManager, "Add")
        FieldContextRemove = New BarButtonItem(FieldContextBarManager, "Remove")
        FieldContextInsertAbove = New BarButtonItem(FieldContextBarManager, "Insert Above")
        FieldContextInsertBelow = New BarButtonItem(FieldContextBarManager, "Insert Below")

        ' Context items reuse the toolbar icons so both entry points look alike; a name with no
        ' matching Case in CreateFieldToolbarSvg falls through to the Insert Below icon.
        ConfigureFieldContextMenuItem(FieldContextAdd, "Add")
        ConfigureFieldContextMenuItem(FieldContextRemove, "Remove")
        ConfigureFieldContextMenuItem(FieldContextInsertAbove, "InsertAbove")
        ConfigureFieldContextMenuItem(FieldContextInsertBelow, "InsertBelow")

        FieldContextMenu.ItemLinks.Add(FieldContextAdd).UserPaintStyle = BarItemPaintStyle.CaptionGlyph
        FieldContextMenu.ItemLinks.Add(FieldContextInsertAbove).UserPaintStyle = BarItemPaintStyle.CaptionGlyph
        FieldContextMenu.ItemLinks.Add(FieldContextInsertBelow).UserPaintStyle = BarItemPaintStyle.CaptionGlyph
        ' BeginGroup draws a separator before Remove, setting it apart from the add and insert
        ' items.
        Dim removeLink = FieldContextMenu.ItemLinks.Add(FieldContextRemove)
        removeLink.BeginGroup = True
        removeLink.UserPaintStyle = BarItemPaintStyle.CaptionGlyph

        ' Each lambda ignores the click arguments and calls the same helper the toolbar buttons
        ' use, so the menu and toolbar behave identically.
        AddHandler FieldContextAdd.ItemClick, Sub() AddField()
        AddHandler FieldContextRemove.ItemClick, Sub() RemoveFocusedField()
        AddHandler FieldContextInsertAbove.ItemClick, Sub() InsertFocusedFieldAbove()
        AddHandler FieldContextInsertBelow.ItemClick, Sub() InsertFocusedFieldBelow()

    End Sub


    ''' <summary>
    ''' Shows the overlay over this form and returns the handle that CloseProgressPanel needs to
    ''' remove it.
    ''' </summary>
    Private Function ShowProgressPanel() As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle
        Return DevExpress.XtraSplashScreen.SplashScreenManager.ShowOverlayForm(Me)
    End Function

    ''' <summary>
    ''' Accepts Nothing so a Finally block can call it even when ShowProgressPanel was never reached
    ''' or threw.
    ''' </summary>
    Private Sub CloseProgressPanel(handle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle)
        If handle IsNot Nothing Then
            DevExpress.XtraSplashScreen.SplashScreenManager.CloseOverlayForm(handle)
        End If
    End Sub

    ''' <summary>
    ''' Appends the generated DBFFileName (Varchar(1000)) and DBFImportDate (DateTime) rows when the
    ''' matching DBFile flags are set, matching column 0 case-insensitively so a repeated call adds
    ''' no duplicate. Load's delimited branch strips these rows before showing the grid, and Test
    ''' and Finish call this afterwards to put them back at the end.
    ''' </summary>
    Private Sub EnsureGeneratedColumns()
        ' Without a structure there is nothing to append to.
        If DBFile.StructuredTable Is Nothing Then Exit Sub

        If DBFile.AddFileName AndAlso Not DBFile.StructuredTable.AsEnumerable().Any(Function(Row) Row(0).ToString().Equals("DBFFileName", StringComparison.OrdinalIgnoreCase)) Then
            Dim newRow As DataRow = DBFile.StructuredTable.NewRow()
            newRow(0) = "DBFFileName"
            newRow(1) = "Varchar(1000)"
            DBFile.StructuredTable.Rows.Add(newRow)
        End If

        If DBFile.AddImportDate AndAlso Not DBFile.StructuredTable.AsEnumerable().Any(Function(Row) Row(0).ToString().Equals("DBFImportDate", StringComparison.OrdinalIgnoreCase)) Then
            Dim newRow As DataRow = DBFile.StructuredTable.NewRow()
            newRow(0) = "DBFImportDate"
            newRow(1) = "DateTime"
            DBFile.StructuredTable.Rows.Add(newRow)
        End If
    End Sub

    ''' <summary>
    ''' Any non-empty DataFileToTableError is shown in red and an empty one is reported as success,
    ''' so callers must set or clear the message before calling.
    ''' </summary>
    Private Sub ShowImportStatus()
        If GlobalVars.DataFileToTableError <> "" Then
            LabelControl1.ForeColor = Color.Red
            LabelControl1.Text = GlobalVars.DataFileToTableError
        Else
            LabelControl1.Text = "Import Successful"
            LabelControl1.ForeColor = Color.Green
        End If
    End Sub

    ''' <summary>
    ''' Builds a 24x24 SVG icon from inline markup by name; "Add", "Remove" and "InsertAbove" have
    ''' their own cases, and every other name, including "InsertBelow", gets the Case Else icon.
    ''' </summary>
    Private Shared Function CreateFieldToolbarSvg(IconName As String) As SvgImage
        Dim svgContent As String
        Select Case IconName
            Case "Add"
                svgContent =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24""><path d=""M12 4v16M4 12h16"" fill=""none"" stroke=""#2E9D62"" stroke-width=""2.4"" stroke-linecap=""round""/></svg>"
            Case "Remove"
                svgContent =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24""><path d=""M5 5l14 14M19 5 5 19"" fill=""none"" stroke=""#D33F49"" stroke-width=""2.4"" stroke-linecap=""round""/></svg>"
            Case "InsertAbove"
                svgContent =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24""><g fill=""none"" stroke-linecap=""round""><path d=""M5 14h14M5 19h14"" stroke=""#667085"" stroke-width=""1.8""/><path d=""M12 3v8M8 7h8"" stroke=""#2E9D62"" stroke-width=""2.2""/></g></svg>"
            Case Else
                svgContent =
                    "<svg xmlns=""http://www.w3.org/2000/svg"" viewBox=""0 0 24 24""><g fill=""none"" stroke-linecap=""round""><path d=""M5 5h14M5 10h14"" stroke=""#667085"" stroke-width=""1.8""/><path d=""M12 13v8M8 17h8"" stroke=""#2E9D62"" stroke-width=""2.2""/></g></svg>"
        End Select

        ' SvgImage loads from a stream, so the markup is encoded as UTF-8 bytes; Using disposes
        ' the stream once FromStream has returned.
        Using stream = New MemoryStream(Encoding.UTF8.GetBytes(svgContent))
            Return SvgImage.FromStream(stream)
        End Using
    End Function

    ''' <summary>
    ''' Makes an icon-only button: the caption is cleared, the label moves to the tooltip, and the
    ''' icon is centred and drawn at 16x16.
    ''' </summary>
    Private Shared Sub ConfigureFieldToolbarButton(Button As SimpleButton, IconName As String, ToolTipText As String)
        Button.Text = ""
        Button.ToolTip = ToolTipText
        Button.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Button.ImageOptions.SvgImage = CreateFieldToolbarSvg(IconName)
        Button.ImageOptions.SvgImageSize = New Size(16, 16)
    End Sub

    ''' <summary>
    ''' Menu items keep the caption given in the constructor, so only the icon is set here.
    ''' </summary>
    Private Shared Sub ConfigureFieldContextMenuItem(Item As BarButtonItem, IconName As String)
        Item.ImageOptions.SvgImage = CreateFieldToolbarSvg(IconName)
        Item.ImageOptions.SvgImageSize = New Size(16, 16)
    End Sub

    Private Sub ConfigureFieldToolbar()
        ConfigureFieldToolbarButton(BtnAddField, "Add", "Add")
        ConfigureFieldToolbarButton(BtnRemoveField, "Remove", "Remove")
        ConfigureFieldToolbarButton(BtnInsertFieldAbove, "InsertAbove", "Insert Above")
        ConfigureFieldToolbarButton(BtnInsertFieldBelow, "InsertBelow", "Insert Below")
    End Sub

    ''' <summary>
    ''' Returns the table behind the field grid, or Nothing when no table is bound.
    ''' </summary>
    Private Function GetGridStructureTable() As DataTable
        ' Commits any cell still being edited so the returned table includes the user's last
        ' input.
        GridView1.PostEditor()
        GridView1.UpdateCurrentRow()

        ' Accepts a DataTable or DataView bound to the control, then falls back to the view's own
        ' DataSource; the underlying DataTable is returned in each case so rows can be inserted by
        ' index.
        If TypeOf GridControl1.DataSource Is DataTable Then
            Return DirectCast(GridControl1.DataSource, DataTable)
        ElseIf TypeOf GridControl1.DataSource Is DataView Then
            Return DirectCast(GridControl1.DataSource, DataView).Table
        ElseIf TypeOf GridView1.DataSource Is DataView Then
            Return DirectCast(GridView1.DataSource, DataView).Table
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Guarantees a bound table for the insert helpers: it reuses the grid's table, or creates an
    ''' empty one whose columns match the file type (Length only for non-delimited files), binds it
    ''' and marks the grid as customized.
    ''' </summary>
    Private Function EnsureGridStructureTable() As DataTable
        Dim FieldTable As DataTable = GetGridStructureTable()

        If FieldTable Is Nothing Then
            FieldTable = New DataTable()
            FieldTable.Columns.Add("Column Name")
            FieldTable.Columns.Add("Datatype")
            If Not DBFile.Delimited Then
                FieldTable.Columns.Add("Length")
            End If

            GridControl1.DataSource = FieldTable
            CustomizedTable = True
        End If

        Return FieldTable
    End Function

    ''' <summary>
    ''' Picks the first free "Column_n" name, counting from 0 and comparing case-insensitively; with
    ''' Column_0 and column_1 present, the loop tries Column_0, then Column_1, and returns Column_2.
    ''' </summary>
    Private Function GetNextFieldName(FieldTable As DataTable) As String
        Dim ColumnNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each Row As DataRow In FieldTable.Rows
            ColumnNames.Add(Row("Column Name").ToString())
        Next

        Dim Index As Integer = 0
        Dim FieldName As String

        Do
            FieldName = "Column_" & Index
            Index += 1
        Loop While ColumnNames.Contains(FieldName)

        Return FieldName
    End Function

    ''' <summary>
    ''' Inserts a default field (next Column_n name, Varchar(50), Length 0 when that column exists)
    ''' at a data-source position, then focuses its name cell with the editor open so the user can
    ''' type over it.
    ''' </summary>
    Private Sub InsertFieldAt(RowIndex As Integer)
        Dim FieldTable As DataTable = EnsureGridStructureTable()
        ' A table lacking either column cannot take the default values, so nothing is inserted.
        If Not FieldTable.Columns.Contains("Column Name") OrElse Not FieldTable.Columns.Contains("Datatype") Then
            Exit Sub
        End If

        ' Clamps the position to the range 0 to Count; with 3 rows, 7 becomes 3 (append) and -2
        ' becomes 0.
        RowIndex = Math.Max(0, Math.Min(RowIndex, FieldTable.Rows.Count))

        Dim NewField As DataRow = FieldTable.NewRow()
        NewField("Column Name") = GetNextFieldName(FieldTable)

        NewField("Datatype") = "Varchar(50)"

        If FieldTable.Columns.Contains("Length") Then
            NewField("Length") = 0
        End If

        ' InsertAt uses a data-source index, which is why callers convert focused handles with
        ' GetDataSourceRowIndex.
        FieldTable.Rows.InsertAt(NewField, RowIndex)
        GridView1.RefreshData()
        ' RefreshData runs first so GetRowHandle can map the new row's index to a view handle.
        GridView1.FocusedRowHandle = GridView1.GetRowHandle(RowIndex)
        GridView1.FocusedColumn = GridView1.Columns.ColumnByFieldName("Column Name")
        GridView1.ShowEditor()

        CustomizedTable = True
    End Sub

    ''' <summary>
    ''' Deletes the data row behind the focused grid row and keeps focus on a nearby row.
    ''' </summary>
    Private Sub RemoveFocusedField()
        Dim FieldTable As DataTable = GetGridStructureTable()
        If FieldTable Is Nothing Then
            Exit Sub
        End If

        ' Handles are view positions, so the focused handle is converted to a data-source index; a
        ' handle with no data row gives a negative index and nothing is removed.
        Dim FocusedRowIndex As Integer = GridView1.GetDataSourceRowIndex(GridView1.FocusedRowHandle)
        If FocusedRowIndex < 0 OrElse FocusedRowIndex >= FieldTable.Rows.Count Then
            Exit Sub
        End If

        FieldTable.Rows.RemoveAt(FocusedRowIndex)
        GridView1.RefreshData()

        ' Focus moves to the same index or, when the last row was removed, to the new last row;
        ' removing index 2 of 3 rows focuses index 1.
        If FieldTable.Rows.Count > 0 Then
            GridView1.FocusedRowHandle = GridView1.GetRowHandle(Math.Min(FocusedRowIndex, FieldTable.Rows.Count - 1))
        End If
        CustomizedTable = True
    End Sub

    ''' <summary>
    ''' Appends a field after the last row.
    ''' </summary>
    Private Sub AddField()
        Dim FieldTable As DataTable = EnsureGridStructureTable()
        InsertFieldAt(FieldTable.Rows.Count)
    End Sub

    ''' <summary>
    ''' With no focused data row, the new field goes to the top.
    ''' </summary>
    Private Sub InsertFocusedFieldAbove()
        EnsureGridStructureTable()
        Dim RowIndex As Integer = GridView1.GetDataSourceRowIndex(GridView1.FocusedRowHandle)
        If RowIndex < 0 Then
            RowIndex = 0
        End If
        InsertFieldAt(RowIndex)
    End Sub

    ''' <summary>
    ''' Inserts after the focused row; with no focused data row it uses Count - 1, so the field is
    ''' appended, which is index 0 on an empty table.
    ''' </summary>
    Private Sub InsertFocusedFieldBelow()
        Dim FieldTable As DataTable = EnsureGridStructureTable()
        Dim RowIndex As Integer = GridView1.GetDataSourceRowIndex(GridView1.FocusedRowHandle)
        If RowIndex < 0 Then
            RowIndex = FieldTable.Rows.Count - 1
        End If
        InsertFieldAt(RowIndex + 1)
    End Sub

    Private Sub BtnAddField_Click(sender As Object, e As EventArgs) Handles BtnAddField.Click
        AddField()
    End Sub

    Private Sub BtnRemoveField_Click(sender As Object, e As EventArgs) Handles BtnRemoveField.Click
        RemoveFocusedField()
    End Sub

    Private Sub BtnInsertFieldAbove_Click(sender As Object, e As EventArgs) Handles BtnInsertFieldAbove.Click
        InsertFocusedFieldAbove()
    End Sub

    Private Sub BtnInsertFieldBelow_Click(sender As Object, e As EventArgs) Handles BtnInsertFieldBelow.Click
        InsertFocusedFieldBelow()
    End Sub

    ''' <summary>
    ''' Right-click handler: it focuses and selects the clicked row, enables the row-specific items
    ''' only when a data row is focused, and shows the field menu at the cursor; clicks on the
    ''' column header panel show no menu.
    ''' </summary>
    Private Sub GridControl1_MouseUp(sender As Object, e As MouseEventArgs) Handles GridControl1.MouseUp
        If e.Button <> MouseButtons.Right Then
            Exit Sub
        End If

        Dim hitInfo = GridView1.CalcHitInfo(e.Location)
        If hitInfo.InColumnPanel Then
            Exit Sub
        End If

        If hitInfo.InRow OrElse hitInfo.InRowCell Then
            GridView1.FocusedRowHandle = hitInfo.RowHandle
            GridView1.ClearSelection()
            GridView1.SelectRow(hitInfo.RowHandle)
        End If

        ' Add is never disabled, so fields can be added even from an empty grid.
        Dim hasFocusedField As Boolean = GridView1.FocusedRowHandle >= 0 AndAlso GridView1.GetDataSourceRowIndex(GridView1.FocusedRowHandle) >= 0
        FieldContextRemove.Enabled = hasFocusedField
        FieldContextInsertAbove.Enabled = hasFocusedField
        FieldContextInsertBelow.Enabled = hasFocusedField
        ' e.Location is relative to the grid, so it is converted to screen coordinates for the
        ' popup.
        FieldContextMenu.ShowPopup(GridControl1.PointToScreen(e.Location), GridControl1)
    End Sub

    ''' <summary>
    ''' Releases the menu objects created in the constructor.
    ''' </summary>
    Private Sub AddDatabaseFile_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        FieldContextMenu.Dispose()
        FieldContextBarManager.Dispose()
    End Sub

    ''' <summary>
    ''' Sets up one of four layouts, tested in order: template, JSON, delimited, then fixed-width;
    ''' each decides which of the field grid, toolbar, Preview button and report list are visible.
    ''' </summary>
    Private Sub AddDatabaseFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigureFieldToolbar()

        If Edit Then
            SimpleButton1.Text = "Rebuild"
        Else
            SimpleButton1.Text = "Preview"
        End If

        ' A tab delimiter character is replaced by the word "Tab" before the property grid
        ' displays DBFile.
        If DBFile.Delimiter = ControlChars.Tab Then
            DBFile.Delimiter = "Tab"
        End If


        PropertyGridDatabaseFile.SelectedObject = DBFile
        DBFile.FileSelection = DBFile.FileSelection

        ' Templates hide the field grid and toolbar and instead list the reports GetReportList
        ' returns for DBFile.TemplateType.
        If DBFile.Template = True Then
            SimpleButton1.Visible = False
            FieldToolbar.Visible = False

            If DBFile.StructuredTable IsNot Nothing Then
                GridControl1.Visible = False
                Dim ReportList As List(Of String) = TemplateProcessing.GetReportList(DBFile.TemplateType)
                For Each Item In ReportList
                    LstChkTemplateReports.Items.Add(Item)
                Next
                ' Re-checks the report stored in DBFile.Templates, stopping at the first match.
                For i As Integer = 0 To LstChkTemplateReports.Items.Count - 1
                    If LstChkTemplateReports.Items(i).Value = DBFile.Templates Then
                        LstChkTemplateReports.Items(i).CheckState = CheckState.Checked
                        Exit For
                    End If
                Next
                LstChkTemplateReports.Visible = True
                DBFile.RefreshOnViewSearch = True
            Else
                GridControl1.Visible = False
                Dim ReportList As List(Of String) = TemplateProcessing.GetReportList(DBFile.TemplateType)
                For Each Item In ReportList
                    LstChkTemplateReports.Items.Add(Item)
                Next
                LstChkTemplateReports.Visible = True

                DBFile.RefreshOnViewSearch = True

                CustomizedTable = True

            End If

        ElseIf DBFile.JSONFile Then
            ' JSON files use the report list for section choices, filled when the AWS command
            ' changes, instead of the field grid.
            FieldToolbar.Visible = False
            GridControl1.Visible = False
            LstChkTemplateReports.Visible = True
        ElseIf DBFile.Delimited Then
            ' Strips the generated DBFFileName and DBFImportDate rows so they are not edited as
            ' ordinary fields; EnsureGeneratedColumns appends them again on Test and Finish.
            If DBFile.StructuredTable IsNot Nothing Then
                For Each Row As DataRow In DBFile.StructuredTable.Rows
                    If DBFile.AddFileName AndAlso Row(0).ToString().Equals("DBFFileName", StringComparison.OrdinalIgnoreCase) Then
                        ' Exit For follows the removal because changing the row collection
                        ' invalidates the For Each enumerator; it also means only the first match
                        ' is removed.
                        DBFile.StructuredTable.Rows.Remove(Row)
                        Exit For
                    End If
                Next

                For Each Row As DataRow In DBFile.StructuredTable.Rows
                    If DBFile.AddImportDate AndAlso Row(0).ToString().Equals("DBFImportDate", StringComparison.OrdinalIgnoreCase) Then
                        DBFile.StructuredTable.Rows.Remove(Row)
                        Exit For
                    End If
                Next


                ' Binding the existing structure lets the user edit it, and CustomizedTable below
                ' makes Test and Finish read those edits back.
                GridControl1.DataSource = DBFile.StructuredTable
                ' Drop-down of type names for the Datatype cell, attached through the grid
                ' column's Name; the same list is built in the fixed-width branch and in
                ' SimpleButton1_Click.
                Dim itemCombo As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()

                itemCombo.Items.Add("Bit")
                itemCombo.Items.Add("Varchar(50)")
                itemCombo.Items.Add("DateTime")
                itemCombo.Items.Add("Decimal(18, 2)")
                itemCombo.Items.Add("Float")
                itemCombo.Items.Add("SmallInt")
                itemCombo.Items.Add("Int")
                itemCombo.Items.Add("BigInt")
                itemCombo.Items.Add("Real")
                itemCombo.Items.Add("TinyInt")
                For Each Column As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
                    If Column.Name = "colDatatype" Then
                        Column.ColumnEdit = itemCombo
                    End If
                Next
                CustomizedTable = True
            End If
        ElseIf DBFile.Delimited = False Then
            ' Fixed-width files have no Preview; an existing structure is bound as it is,
            ' otherwise a three-column table with one starter row is created.
            SimpleButton1.Visible = False
            If DBFile.StructuredTable IsNot Nothing Then
                GridControl1.DataSource = DBFile.StructuredTable
                CustomizedTable = True
            Else
                DBFile.StructuredTable = New DataTable

                DBFile.StructuredTable.Columns.Add("Column Name")
                DBFile.StructuredTable.Columns.Add("Datatype")
                DBFile.StructuredTable.Columns.Add("Length")

                GridControl1.DataSource = DBFile.StructuredTable

                Dim itemCombo As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()

                itemCombo.Items.Add("Bit")
                itemCombo.Items.Add("Varchar(50)")
                itemCombo.Items.Add("DateTime")
                itemCombo.Items.Add("Decimal(18, 2)")
                itemCombo.Items.Add("Float")
                itemCombo.Items.Add("SmallInt")
                itemCombo.Items.Add("Int")
                itemCombo.Items.Add("BigInt")
                itemCombo.Items.Add("Real")
                itemCombo.Items.Add("TinyInt")

                For Each Column As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
                    If Column.Name = "colDatatype" Then
                        Column.ColumnEdit = itemCombo
                    End If
                Next

                ' The Length cell gets an Up button that appends a field and a Down button that
                ' removes the focused one, both handled by Add_ButtonClick.
                Dim ButtonEditGrid As DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
                AddHandler ButtonEditGrid.ButtonClick, AddressOf Add_ButtonClick
                Dim ButtonAdd As New DevExpress.XtraEditors.Controls.EditorButton
                ButtonAdd.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                Dim ButtonRemove As New DevExpress.XtraEditors.Controls.EditorButton
                ButtonRemove.Kind = DevExpress.XtraEditors.Controls.ButtonPredefines.Down
                ButtonEditGrid.Buttons.Clear()
                ButtonEditGrid.Buttons.Add(ButtonAdd)
                ButtonEditGrid.Buttons.Add(ButtonRemove)

                For Each Column As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
                    If Column.Name = "colLength" Then
                        Column.ColumnEdit = ButtonEditGrid
                        ' The buttons appear only in the focused row, so Down acts on the row it
                        ' is shown in.
                        Column.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedRow
                    End If
                Next

                ' Starter row so the grid is not empty; Length is stored as the string "0" because
                ' columns added without a type are String columns.
                Dim Row As DataRow = DBFile.StructuredTable.NewRow()
                Row(0) = "Column1"
                Row(1) = "Varchar(50)"
                Row(2) = "0"
                DBFile.StructuredTable.Rows.Add(Row)
                CustomizedTable = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the table name, settles DBFile.StructuredTable, appends generated columns, sanitises
    ''' names, validates, and closes with ClosedEarly False; any failure leaves the form open with
    ''' the error shown.
    ''' </summary>
    Private Sub BtnFinish_Click(sender As Object, e As EventArgs) Handles BtnFinish.Click
        Try


            ' A blank table name stops here with the message in red, and the form stays open.
            If DBFile.Name = "" Then
                GlobalVars.DataFileToTableError = "No table name provided.  Please provide a table name before continuing."
                If GlobalVars.DataFileToTableError <> "" Then
                    LabelControl1.ForeColor = Color.Red
                    LabelControl1.Text = GlobalVars.DataFileToTableError
                Else
                    LabelControl1.Text = "Import Successful"
                    LabelControl1.ForeColor = Color.Green
                End If
                Exit Sub
            End If

            If Not DBFile.JSONFile Then
                ' Edited grid contents win over regeneration; ToTable copies the view's rows, in
                ' view order, into a new table that is no longer tied to the grid.
                If CustomizedTable AndAlso GridView1.DataSource IsNot Nothing Then
                    DBFile.StructuredTable = New DataTable

                    Dim DtView As DataView = CType(GridView1.DataSource, DataView)
                    DBFile.StructuredTable = DtView.ToTable()
                Else
                    ' Non-template files without grid edits get a recommended structure, and a
                    ' non-empty error message after that call aborts; templates build theirs
                    ' through ImportFileToTable.
                    If Not DBFile.Template Then
                        DBFile.StructuredTable = DBFile.GetRecommendedStructure()
                        If GlobalVars.DataFileToTableError <> "" Then
                            ShowImportStatus()
                            Exit Sub
                        End If
                    Else
                        DBFile.ImportFileToTable()
                    End If
                End If
                EnsureGeneratedColumns()
            End If

            ' Nothing above sets StructuredTable for JSON files, so it must already hold a table
            ' from an earlier Test; a Nothing table ends in the Catch.
            For Each Row As DataRow In DBFile.StructuredTable.Rows
                ' Keeps only word characters, backslashes and hyphens; "Order Date (UTC)" becomes
                ' "OrderDateUTC".
                Row(0) = Regex.Replace(CStr(Row(0)), "[^\w\\-]", "")
            Next

            ' Validation is skipped for JSON and template imports; a False result shows whatever
            ' DataFileToTableError holds and keeps the form open.
            If Not DBFile.JSONFile AndAlso Not DBFile.Template AndAlso Not DBFile.ValidateStructuredImport() Then
                ShowImportStatus()
                Exit Sub
            End If

            ' The table name gets the same character filter as the column names.
            DBFile.Name = Regex.Replace(DBFile.Name, "[^\w\\-]", "")

            ' The only place that clears ClosedEarly, immediately before closing.
            ClosedEarly = False
            Close()

        Catch ex As Exception
            ' Any exception keeps the form open with a prefixed message in the status label.
            GlobalVars.DataFileToTableError = "Error finishing database file import. " & ex.Message
            ShowImportStatus()
        End Try
    End Sub

    ''' <summary>
    ''' Handles the Length cell buttons from the fixed-width layout: Up appends a field and Down
    ''' removes the focused field.
    ''' </summary>
    Private Sub Add_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs)
        Select Case e.Button.Kind
            Case DevExpress.XtraEditors.Controls.ButtonPredefines.Up
                Dim FieldTable As DataTable = EnsureGridStructureTable()
                InsertFieldAt(FieldTable.Rows.Count)
            Case DevExpress.XtraEditors.Controls.ButtonPredefines.Down
                RemoveFocusedField()
        End Select
    End Sub

    ''' <summary>
    ''' Preview/Rebuild replaces the grid with DBFile.GetRecommendedStructure while the overlay is
    ''' shown; Exit Sub inside Try still runs Finally, so the overlay is closed on every path.
    ''' </summary>
    Private Sub SimpleButton1_Click(sender As Object, e As EventArgs) Handles SimpleButton1.Click
        Dim progressHandle As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
        Try
            progressHandle = ShowProgressPanel()
            Dim dtRecomendedStructure As DataTable = DBFile.GetRecommendedStructure()
            ' A non-empty error after the call is treated as failure, and the grid keeps its
            ' previous contents.
            If GlobalVars.DataFileToTableError <> "" Then
                ShowImportStatus()
                Exit Sub
            End If

            GridControl1.DataSource = dtRecomendedStructure

            Dim itemCombo As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()

            itemCombo.Items.Add("Bit")
            itemCombo.Items.Add("Varchar(50)")
            itemCombo.Items.Add("DateTime")
            itemCombo.Items.Add("Decimal(18, 2)")
            itemCombo.Items.Add("Float")
            itemCombo.Items.Add("SmallInt")
            itemCombo.Items.Add("Int")
            itemCombo.Items.Add("BigInt")
            itemCombo.Items.Add("Real")
            itemCombo.Items.Add("TinyInt")
            For Each Column As DevExpress.XtraGrid.Columns.GridColumn In GridView1.Columns
                If Column.Name = "colDatatype" Then
                    Column.ColumnEdit = itemCombo
                End If
            Next
            ' The previewed structure now counts as the user's table, so Test and Finish read the
            ' grid instead of regenerating it.
            CustomizedTable = True
        Catch ex As Exception
            GlobalVars.DataFileToTableError = "Error previewing database file. " & ex.Message
            ShowImportStatus()
        Finally
            CloseProgressPanel(progressHandle)
        End Try
    End Sub


    ''' <summary>
    ''' Runs a trial import into DBFile without closing the form, choosing the structure the same
    ''' way Finish does, then reports the outcome in the status label.
    ''' </summary>
    Private Sub BtnTest_Click(sender As Object, e As EventArgs) Handles BtnTest.Click


        Try


            ' Cleared first so the checks below and ShowImportStatus see only errors from this
            ' run.
            GlobalVars.DataFileToTableError = ""
            If DBFile.JSONFile Then
                ' Only this AWS command gets a structure built here from the selected section; the
                ' generated columns are appended directly rather than through
                ' EnsureGeneratedColumns.
                If DBFile.JSONType = "AWS" AndAlso DBFile.JSONAWSCommand = "GetAccountAuthorizationDetails_V2" Then
                    DBFile.StructuredTable = DBFile.AWSStructure(DBFile.JSONSelection, New DataTable)
                    If DBFile.AddFileName Then
                        Dim FileRow As DataRow = DBFile.StructuredTable.NewRow()
                        FileRow(0) = "DBFFileName"
                        FileRow(1) = "Varchar(1000)"
                        DBFile.StructuredTable.Rows.Add(FileRow)
                    End If
                    If DBFile.AddImportDate Then
                        Dim DateRow As DataRow = DBFile.StructuredTable.NewRow()
                        DateRow(0) = "DBFImportDate"
                        DateRow(1) = "DateTime"
                        DBFile.StructuredTable.Rows.Add(DateRow)
                    End If
                End If
            ElseIf DBFile.Template Then
                DBFile.ImportFileToTable(True, False)
            Else
                ' Same choice as Finish: the grid contents when customized, otherwise a
                ' recommended structure.
                If CustomizedTable Then
                    DBFile.StructuredTable = New DataTable

                    Dim DtView As DataView = CType(GridView1.DataSource, DataView)
                    DBFile.StructuredTable = DtView.ToTable()
                Else
                    DBFile.StructuredTable = DBFile.GetRecommendedStructure()
                    If GlobalVars.DataFileToTableError <> "" Then
                        ShowImportStatus()
                        Exit Sub
                    End If
                End If
                EnsureGeneratedColumns()
                ' The status shown afterwards comes from DataFileToTableError, not from this
                ' call's return value.
                DBFile.ValidateStructuredImport()
            End If
            If DBFile.JSONFile Then
                DBFile.ImportFileToTable(True, False)
            End If
            ' Once a template report has been chosen, the grid is rebound to the resulting
            ' structure.
            If DBFile.Templates <> "" Then
                GridControl1.DataSource = DBFile.StructuredTable
            End If
            ShowImportStatus()
        Catch ex As Exception
            GlobalVars.DataFileToTableError = "Error testing database file import. " & ex.Message
            ShowImportStatus()
        End Try

    End Sub

    ''' <summary>
    ''' Only checking an item acts: for AWS JSON files the checked section becomes JSONSelection,
    ''' and for other types the checked report sets both Templates and the table Name.
    ''' </summary>
    Private Sub LstChkTemplateReports_ItemCheck(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs) Handles LstChkTemplateReports.ItemCheck
        If e.State = CheckState.Checked Then
            Try
                If DBFile.Type = "JSON" Then
                    If DBFile.JSONType = "AWS" Then
                        DBFile.JSONSelection = CStr(LstChkTemplateReports.Items(e.Index).Value)
                    End If
                Else
                    DBFile.Templates = CStr(LstChkTemplateReports.Items(e.Index).Value)
                    DBFile.Name = DBFile.Templates
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub PropertyGridDatabaseFile_CellValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridDatabaseFile.CellValueChanged
        ' Detaching DBFile, clearing the rows and reattaching it makes the property grid rebuild
        ' its rows after any of these three properties changes.
        If e.Row.Name = "rowFileSelection" Then
            PropertyGridDatabaseFile.SelectedObject = Nothing
            PropertyGridDatabaseFile.Rows.Clear()
            PropertyGridDatabaseFile.SelectedObject = DBFile

        ElseIf e.Row.Name = "rowJSONAWSCommand" Then
            PropertyGridDatabaseFile.SelectedObject = Nothing
            PropertyGridDatabaseFile.Rows.Clear()
            PropertyGridDatabaseFile.SelectedObject = DBFile

            ' The report list doubles as the section list for AWS JSON input; only
            ' GetAccountAuthorizationDetails_V2 adds sections, so any other command leaves the
            ' list empty.
            LstChkTemplateReports.Items.Clear()
            If DBFile.JSONAWSCommand = "GetAccountAuthorizationDetails_V2" Then
                LstChkTemplateReports.Items.Add("GroupDetailList")
                LstChkTemplateReports.Items.Add("Policies")
                LstChkTemplateReports.Items.Add("RoleDetailList")
                LstChkTemplateReports.Items.Add("UserDetailList")
            End If

        ElseIf e.Row.Name = "rowJSONType" Then
            PropertyGridDatabaseFile.SelectedObject = Nothing
            PropertyGridDatabaseFile.Rows.Clear()
            PropertyGridDatabaseFile.SelectedObject = DBFile

        End If
    End Sub
End Class
