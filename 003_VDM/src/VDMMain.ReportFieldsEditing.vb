' Manages the report-field list of the main form and the field tree next to it. Mouse-down on the
' list records the item and position, and mouse-move then starts a drag whose data is the item
' index as text, which drag-enter and drag-over accept as a move. Double-click and the right-click
' menu send "@DBF" items to the custom-function editor and other items to removal.
' CustomFunctionInput dialogs create "@PB" bucket items or "Database Function" report fields in
' the current view. Option Compare Text makes the = and <> string tests below case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Any exception from the chat refresh is swallowed, so it never reaches the report edit that
    ''' called this.
    ''' </summary>
    Private Sub RefreshBuilderChatAfterReportDefinitionChange()
        Try
            RefreshRegisteredBuilderChatCurrentReportContext()
        Catch
        End Try
    End Sub

#Region "Report Design - Field Drag And Drop"
    ''' <summary>
    ''' Set by both the list and the tree mouse-down; MouseMove measures drag distance from it.
    ''' </summary>
    Dim MouseDownPos As Point
    Dim NodeClicked As TreeListNode
    ''' <summary>
    ''' Each tree mouse-down moves the old NodeClicked here before overwriting it.
    ''' </summary>
    Dim PreviousNodeClicked As TreeListNode
    ''' <summary>
    ''' Text of the list item under the last mouse-down, or "" when the press hit no item; MouseMove
    ''' starts no drag while it is "".
    ''' </summary>
    Dim ReportFieldClicked As String
    ''' <summary>
    ''' True after a mouse-down on a list item, False after one on empty space.
    ''' </summary>
    Dim ReportListReorder As Boolean
    ''' <summary>
    ''' While False, a double-click only sets it to True and does nothing else.
    ''' </summary>
    Dim DoMouseDouble As Boolean
    ''' <summary>
    ''' Holds the latest right-click menu so the next right-click can dispose it before building a
    ''' new one.
    ''' </summary>
    Dim ReportFieldsContext As ContextMenuStrip
#End Region

#Region "Report Design - Add Report Field"
    Private Sub LstReportFields_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lstReportFields.DragEnter
        Try
            ' The drag text is the index string from MouseMove; if it cannot convert to Integer
            ' the exception skips the next lines, Effect keeps its default and no drop is offered.
            Dim SourceIndex As Integer = e.Data.GetData(DataFormats.Text)
            Dim TargetIndex As Integer = lstReportFields.IndexFromPoint(lstReportFields.PointToClient(New Point(e.X, e.Y)))
            e.Effect = DragDropEffects.Move
        Catch Ex As Exception

        End Try
    End Sub

    Private Sub LstReportFields_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles lstReportFields.DragOver
        Try
            ' Only text payloads get the move effect; other data leaves the default effect.
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
                Dim SourceIndex As Integer = e.Data.GetData(DataFormats.Text)
                Dim TargetIndex As Integer = lstReportFields.IndexFromPoint(lstReportFields.PointToClient(New Point(e.X, e.Y)))
                ' NoMatches comes back when the pointer is over empty list space, and the current
                ' selection is then left as it is.
                If TargetIndex <> System.Windows.Forms.ListBox.NoMatches Then
                    lstReportFields.SetSelected(TargetIndex, True)
                    ' The report is marked changed only when a drop follows (LstReportFields_DragDrop).
                End If
            End If
        Catch Ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' SelectedItem here is the item that MouseDown selected at the same point. Any exception is
    ''' logged with ID 402 rather than raised.
    ''' </summary>
    Private Sub LstReportFields_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseDoubleClick
        Try
            If DoMouseDouble Then
                Dim ClickPoint As Point = New Point(e.Location)
                Dim index As Integer = lstReportFields.IndexFromPoint(ClickPoint)
                If index >= 0 Then
                    ' Only items starting with "@DBF." open the editor; every other item under the
                    ' pointer is removed.
                    If lstReportFields.SelectedItem.ToString.StartsWith("@DBF.") Then
                        EditCustomFieldFunction()
                    Else
                        RemoveReportField()
                    End If

                End If
            Else
                DoMouseDouble = True
            End If
        Catch Ex As Exception
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error removing report field. " & Ex.Message, False, Location:="DoubleClick", Type:="Error", ID:=402, Connection:=AppConnections.ReturnConnection(AppConnections.SelectedConnection))
        End Try
    End Sub
    Private Sub EditPBField(ByVal Item As String)
        Dim NewCustomFunction As String = ""
        Dim NewColumnName As String = ""
        Dim Header As String = "Edit Percent Bucket"

        Dim CustomFieldInput As New CustomFunctionInput
        CustomFieldInput.Header = Header

        Dim ManipString() As String = Split(Item, " As ")
        CustomFieldInput.InputText = ManipString(0)
        If ManipString.Count > 1 Then
            CustomFieldInput.ColumnName = ManipString(1)
        End If

        CustomFieldInput.btnOkay.Text = "Update"
        CustomFieldInput.ShowDialog()
        NewCustomFunction = CustomFieldInput.CustomFunction
        NewColumnName = CustomFieldInput.ColumnName

        Select Case CustomFieldInput.Selection

            Case "Add"
                If NewCustomFunction <> "" Then
                    AddCustomBucket(NewCustomFunction, NewColumnName)
                    ChangesMade()
                    RestoreGridLayout = False
                End If
            Case "Remove"

            ' When Selection is empty the dialog was closed without an action and gave no
            ' function, so no bucket is added.
            Case ""
                If NewCustomFunction <> "" Then
                    If ManipString.Count > 1 Then
                        Dim Comparison As String = ManipString(1)
                    End If
                    AddCustomBucket(NewCustomFunction, NewColumnName)
                    ChangesMade()
                    RestoreGridLayout = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Returns the text before the first alias keyword, checking " As ", " as ", " AS " and " aS "
    ''' in that order with case-sensitive Contains, e.g. "SUM(x) as Total" gives "SUM(x)". A value
    ''' with none of these gives "", not the value itself.
    ''' </summary>
    Private Function RemoveAsPortion(ByVal Value As String) As String
        Dim Result As String
        If Value.Contains(" As ") Then
            Dim ManipString() As String = Split(Value, " As ")
            Result = ManipString(0)
        ElseIf Value.Contains(" as ") Then
            Dim ManipString() As String = Split(Value, " as ")
            Result = ManipString(0)
        ElseIf Value.Contains(" AS ") Then
            Dim ManipString() As String = Split(Value, " AS ")
            Result = ManipString(0)
        ElseIf Value.Contains(" aS ") Then
            Dim ManipString() As String = Split(Value, " aS ")
            Result = ManipString(0)
        Else
            Result = ""
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Shows the dialog only for the first report field whose Value() matches the selected item's
    ''' text. If no field matches, no dialog opens. The profile combo lists every report connection
    ''' only when there are several and MultipleDatabase is on. Otherwise it lists just the selected
    ''' connection.
    ''' </summary>
    Private Sub EditCustomFieldFunction()
        Dim NewCustomFunction As String = ""
        Dim NewColumnName As String = ""
        Dim Header As String = "Edit Custom Function"

        Dim CustomFieldInput As New CustomFunctionInput
        CustomFieldInput.Header = Header

        ' Retrieve the current view object
        Dim CurrentReport As ViewInfo = RunInfo.ReturnView()
        Dim AllConnections As List(Of String) = RetrieveReportConnections()

        If AllConnections.Count > 1 AndAlso VDMSettings.MultipleDatabase = True Then
            For i = 0 To AllConnections.Count - 1
                CustomFieldInput.cmbProfiles.Properties.Items.Add(AllConnections(i))
            Next
        Else
            CustomFieldInput.cmbProfiles.Properties.Items.Add(AppConnections.SelectedConnection)
        End If

        ' Set combo box to display the currently selected profile.
        CustomFieldInput.cmbProfiles.EditValue = AppConnections.SelectedConnection

        ' Loop through the report fields in the current view
        For i = 0 To CurrentReport.ReportFields.Count - 1
            ' Option Compare Text makes this match case-insensitive.
            If CurrentReport.ReportFields(i).Value() = lstReportFields.SelectedItem.ToString Then
                CustomFieldInput.InputText = CurrentReport.ReportFields(i).CustomFunction
                CustomFieldInput.ColumnName = CurrentReport.ReportFields(i).Field
                CustomFieldInput.btnOkay.Text = "Update"
                CustomFieldInput.ShowDialog()
                Dim DBFunction As New DBF
                DBFunction.DBFunction = CustomFieldInput.CustomFunction
                DBFunction.Name = CustomFieldInput.ColumnName
                DBFunction.AlternateName = "@DBF " & CustomFieldInput.CustomFunction
                DBFunction.FullName = "@DBF " & CustomFieldInput.CustomFunction & " As " & CustomFieldInput.ColumnName

                ' An empty Selection means the dialog closed without an action, and the field
                ' stays unchanged.
                Select Case CustomFieldInput.Selection
                    Case "Add"
                        CurrentReport.ReportFields(i).Field = CustomFieldInput.ColumnName
                        CurrentReport.ReportFields(i).CustomFunction = CustomFieldInput.CustomFunction
                        CurrentReport.ReportFields(i).Connection = CustomFieldInput.cmbProfiles.EditValue
                        ' The selected item must be an ImageListBoxItem or this cast throws; its
                        ' Value and Description are rewritten so the list shows the field's new
                        ' Value.
                        DirectCast(lstReportFields.SelectedItem, DevExpress.XtraEditors.Controls.ImageListBoxItem).Value = CurrentReport.ReportFields(i).Value
                        DirectCast(lstReportFields.SelectedItem, DevExpress.XtraEditors.Controls.ImageListBoxItem).Description = CurrentReport.ReportFields(i).Value
                        ' Rebuilds the dependent field lists from the edited view;
                        ' RestoreGridLayout False keeps the old grid layout from being reapplied.
                        RepopulateFields(CurrentReport, False)
                        RestoreGridLayout = False
                    Case "Remove"
                        RemoveReportField()
                        RestoreGridLayout = False

                    Case ""
                        Exit Sub
                End Select

                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Matches the function by Name and drops the first list item whose text equals its FullName.
    ''' Exit Sub right after the Remove stops the index loop from running past the shortened
    ''' collection.
    ''' </summary>
    Private Sub RemoveDBFunction(ByVal DBFunction As DBF)
        For i = 0 To ViewDBFunctions.Count - 1
            If DBFunction.Name = ViewDBFunctions(i).Name Then
                For c = 0 To lstReportFields.Items.Count - 1
                    If lstReportFields.Items.Item(c).ToString = DBFunction.FullName Then
                        lstReportFields.Items.RemoveAt(c)
                        Exit For
                    End If
                Next
                ViewDBFunctions.Remove(ViewDBFunctions(i))
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first function with a matching Name, or a new empty DBF when none matches, so
    ''' the result is never Nothing.
    ''' </summary>
    Private Function RetrieveDBF(ByVal Name As String) As DBF
        Dim ReturnDBF As DBF
        For i = 0 To ViewDBFunctions.Count - 1
            If Name = ViewDBFunctions(i).Name Then
                ReturnDBF = ViewDBFunctions(i)
                Return ReturnDBF
            End If
        Next
        ReturnDBF = New DBF
        Return ReturnDBF
    End Function
    Private Sub LstReportFields_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseDown
        MouseDownPos = e.Location
        ' Pressing an item also selects it, so the menu and double-click handlers act on the item
        ' under the pointer.
        Dim indexNo As Integer = lstReportFields.IndexFromPoint(e.Location)
        If indexNo <> System.Windows.Forms.ListBox.NoMatches Then
            lstReportFields.SelectedIndex = indexNo
            ReportFieldClicked = lstReportFields.SelectedItem.ToString()
            ReportListReorder = True
        Else
            ReportFieldClicked = ""
            ReportListReorder = False
        End If
    End Sub

    ''' <summary>
    ''' With the left button held, a move of even one pixel from MouseDownPos starts the drag.
    ''' </summary>
    Private Sub LstReportFields_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseMove
        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            If ReportFieldClicked = "" Then Exit Sub


            Dim deltaX As Integer = e.X - MouseDownPos.X
            Dim deltaY As Integer = e.Y - MouseDownPos.Y
            If Math.Abs(deltaX) >= 1 OrElse Math.Abs(deltaY) >= 1 Then
                ' The index is taken at the press point, not the current point, so the dragged
                ' item is the one pressed; item 3 travels as the text "3".
                Dim index As Integer = lstReportFields.IndexFromPoint(MouseDownPos)
                If index <> System.Windows.Forms.ListBox.NoMatches Then
                    lstReportFields.DoDragDrop(index.ToString(), DragDropEffects.Move)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A new menu is built on each right-click, so its Edit or Add entry reflects the selection at
    ''' that moment.
    ''' </summary>
    Private Sub LstReportFields_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstReportFields.MouseUp
        Try
            If e.Button = MouseButtons.Right Then

                Dim ReportList As ImageListBoxControl = sender
                If ReportFieldsContext IsNot Nothing Then ReportFieldsContext.Dispose()
                Dim rfContext As New ContextMenuStrip
                ReportFieldsContext = rfContext
                rfContext.Items.Add("Remove", Nothing, Sub(sender1, e1) RemoveReportField())
                rfContext.Items.Add(New ToolStripSeparator)
                ' SelectedItem is Nothing when no item is selected, and then the add entry is
                ' offered. This test uses "@DBF" without the dot that the
                ' double-click handler checks.
                If lstReportFields.SelectedItem IsNot Nothing AndAlso lstReportFields.SelectedItem.ToString.StartsWith("@DBF") Then
                    rfContext.Items.Add("Edit Custom Field/Function", Nothing, Sub(sender12, e12) EditCustomFieldFunction())
                Else
                    rfContext.Items.Add("Add Custom Field/Function", Nothing, Sub(sender12, e12) AddCustomFieldOrFunction())
                End If
                ' MousePosition is in screen coordinates; converting it to list coordinates lets
                ' Show place the menu at the cursor relative to lstReportFields.
                Dim point As Point = ReportList.PointToClient(MousePosition)
                rfContext.Show(lstReportFields, point.X, point.Y)
            End If
        Catch Ex As Exception

        End Try


    End Sub
    Private Sub AddPercentageBucket()
        Dim NewCustomFunction As String = ""
        Dim NewColumnName As String = ""

        Dim CustomFieldInput As New CustomFunctionInput
        CustomFieldInput.Header = "Edit Custom Function"

        CustomFieldInput.ShowDialog()

        NewCustomFunction = CustomFieldInput.CustomFunction
        NewColumnName = CustomFieldInput.ColumnName

        If NewCustomFunction <> "" Then
            AddCustomBucket(NewCustomFunction, NewColumnName)
            ChangesMade()
            RestoreGridLayout = False
        End If

    End Sub
    Private Sub AddCustomBucket(ByVal Value As String, ByVal Value2 As String)

        If Value2 = "" Then
            lstReportFields.Items.Add("@PB " & Value)
        Else
            lstReportFields.Items.Add("@PB " & Value & " As " & Value2)
        End If

    End Sub
    Private Sub AddCustomFieldOrFunction()

        Dim NewCustomFunction As String = ""
        Dim NewColumnName As String = ""

        Dim CustomFieldInput As New CustomFunctionInput
        CustomFieldInput.Header = "Edit Custom Function"

        ' Get all connections associated with report fields
        Dim AllConnections As List(Of String) = RetrieveReportConnections()

        ' Check if multiple databases are available and if VDM is connected to more than one database. If so, add all connections to the list box.
        If AllConnections.Count > 1 AndAlso VDMSettings.MultipleDatabase = True Then
            For i = 0 To AllConnections.Count - 1
                CustomFieldInput.cmbProfiles.Properties.Items.Add(AllConnections(i))
            Next
        Else
            ' Add the currently selected connection to the list box
            CustomFieldInput.cmbProfiles.Properties.Items.Add(AppConnections.SelectedConnection)
        End If

        ' Set the combo box to display the currently selected profile.
        CustomFieldInput.cmbProfiles.EditValue = AppConnections.SelectedConnection


        ' The connection property will be set after the OK button is clicked.
        CustomFieldInput.ShowDialog()

        NewColumnName = CustomFieldInput.ColumnName


        If NewColumnName <> "" Then
            Dim CurrentReport As ViewInfo = RunInfo.ReturnView()
            Dim NewReportField As New ReportField
            NewReportField.Field = NewColumnName
            NewReportField.Table = "@DBF"
            NewReportField.CustomFunction = CustomFieldInput.CustomFunction
            ' Check if multiple databases are available and if VDM is connected to more than one database. If so, set the connection property to the selected connection.
            If AllConnections.Count > 1 AndAlso VDMSettings.MultipleDatabase = True Then
                NewReportField.Connection = CustomFieldInput.cmbProfiles.EditValue
            Else
                NewReportField.Connection = ""
            End If
            NewReportField.Type = "Database Function"
            CurrentReport.ReportFields.Add(NewReportField)
            NewReportField.InsertToList(True, CurrentReport)
            RestoreGridLayout = False
        End If


    End Sub
    ''' <summary>
    ''' Finds the stored function by FullName (case-insensitive) and re-adds it without appending it
    ''' to ViewDBFunctions again. Names with no match do nothing.
    ''' </summary>
    Public Sub AddDBFunction(ByVal DBFunction As String, ByVal VoV As Boolean)
        For i = 0 To ViewDBFunctions.Count - 1
            If DBFunction = ViewDBFunctions(i).FullName Then
                AddCustomFunction(ViewDBFunctions(i), False, VoV)
                Exit Sub
            End If
        Next
    End Sub
    ''' <summary>
    ''' AddToReportFields True also records the function in ViewDBFunctions. VoV True skips only the
    ''' list box item; the combos are still filled. Sort, group and summary combos get the
    ''' function's Name, while the filter combo gets its expression.
    ''' </summary>
    Private Sub AddCustomFunction(ByVal DBFunction As DBF, ByVal AddToReportFields As Boolean, Optional ByVal VoV As Boolean = False)
        If AddToReportFields Then ViewDBFunctions.Add(DBFunction)
        Dim newListItem As New DevExpress.XtraEditors.Controls.ImageListBoxItem With {.Value = DBFunction.FullName, .Description = DBFunction.FullName, .ImageIndex = 4}
        AddCmbItem(RunInfo.ReturnView, cmbSortFields, DBFunction.Name, 0)
        If VoV = False Then
            lstReportFields.Items.Add(newListItem)
        End If
        AddCmbItem(RunInfo.ReturnView, cmbFilterFields, DBFunction.DBFunction, 0)
        AddCmbItem(RunInfo.ReturnView, cmbGroup, DBFunction.Name, 0)
        AddCmbItem(RunInfo.ReturnView(), CmbSummaryField, DBFunction.Name, 0)
    End Sub

#End Region

#Region "Report Design - Field Add (On Click/Drag and Drop)"

    ''' <summary>
    ''' Each click shifts NodeClicked into PreviousNodeClicked and focuses the clicked node. If hit
    ''' testing throws, NodeClicked becomes Nothing after the same shift.
    ''' </summary>
    Private Sub TvFiles_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvFiles.MouseDown
        Try
            MouseDownPos = e.Location
            Dim node As TreeListHitInfo = tvFiles.CalcHitInfo(New Point(e.X, e.Y))
            If Not node Is Nothing Then
                PreviousNodeClicked = NodeClicked
                NodeClicked = node.Node
                tvFiles.SetFocusedNode(node.Node)
            End If
        Catch ex As Exception
            PreviousNodeClicked = NodeClicked
            NodeClicked = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Picks the formulas subfolder name for the selected connection, trying the connection name,
    ''' then the DSN, then the database name, and returns "" when none exists. The directory setting
    ''' is joined with no separator, so it must end with one, e.g. "C:\F\" plus "Sales" tests
    ''' "C:\F\Sales".
    ''' </summary>
    Private Function ReturnDBName() As String
        Dim CurrentDConnection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
        Dim DBName As String = ""

        If Directory.Exists(VDMSettings.DefaultFormulasDirectory & CurrentDConnection.ConnectionName) Then
            DBName = CurrentDConnection.ConnectionName
        ElseIf Directory.Exists(VDMSettings.DefaultFormulasDirectory & CurrentDConnection.DConnection.DSN) And CurrentDConnection.DConnection.DSN <> "" Then
            DBName = CurrentDConnection.DConnection.DSN
        ElseIf Directory.Exists(VDMSettings.DefaultFormulasDirectory & CurrentDConnection.DConnection.Database) Then
            ' When Database is empty, the folder tested is DefaultFormulasDirectory itself, whose
            ' files the tree lists with no folder name (PopulateTables), so no name is returned.
            If CurrentDConnection.DConnection.Database = "" Then
                DBName = ""
            Else
                DBName = CurrentDConnection.DConnection.Database
            End If
        End If

        Return DBName
    End Function


#End Region

End Class
