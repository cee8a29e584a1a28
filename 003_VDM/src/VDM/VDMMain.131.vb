' Lets the user reorder scheduler views and their executions by dragging within two checked lists,
' and keeps the schedule's Views and Executions collections in the same order as the lists.
' Pressing the mouse button records the start point and loads the clicked item into the property
' grid. Moving more than 5 pixels starts the drag, DragOver accepts only drops from the same list,
' and DragDrop moves both the list item and the model object. The remaining handlers reset the
' current view's visualization or finished report, mirror ribbon checkboxes into view flags, and
' read command table files. Option Compare Text makes every "=" string test and "Select Case"
' below case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Where the mouse went down in the views list. Point.Empty means no drag is pending: MouseMove
    ''' tests for it, and a drop resets to it.
    ''' </summary>
    Dim ptStartSchedulerView As Point
    Dim ptStartSchedulerExecution As Point
    ''' <summary>
    ''' Finds the pressed view by matching its name, case-insensitively, and makes it the shared
    ''' vdmschedule.SchedulerView. DragDropSchedulerViews moves that view and the executions
    ''' handlers read it, so this press must come before them.
    ''' </summary>
    Private Sub DragStartSchedulerViews(sender As Object, e As MouseEventArgs) Handles LstSchedulerViews.MouseDown
        Dim Source As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
        ptStartSchedulerView = New Point(e.X, e.Y)
        Dim Index As Integer = Source.IndexFromPoint(ptStartSchedulerView)

        ' A press on empty space clears the start point so DragMoveSchedulerViews cannot start a
        ' drag.
        If Index = -1 Then
            ptStartSchedulerView = Point.Empty
            Exit Sub
        End If

        Dim Obj As Object = Source.Items(Source.IndexFromPoint(ptStartSchedulerView))
        For Each SV As SchedulerView In vdmschedule.Schedule.Views
            If Obj IsNot Nothing Then
                If SV.View = Obj.ToString Then
                    PropertyGridAll.SelectedObject = SV
                    vdmschedule.SchedulerView = SV
                    LstExecutions.Items.Clear()
                    ' Refills the executions list in the same order as SV.Executions, with each
                    ' check state taken from Enabled. DragDropSchedulerExecutions relies on the
                    ' list index equalling the collection index.
                    For Each SE As SchedulerExecution In SV.Executions
                        Dim SESelected As Integer = LstExecutions.Items.Add(SE.JobName, SE.Enabled)
                    Next
                    Exit For
                End If
            End If
        Next

        ' Execution buttons are enabled only when at least one view exists, whichever item was
        ' pressed.
        If LstSchedulerViews.Items.Count = 0 Then
            BtnAddSchedulerExecution.Enabled = False
            BtnAddSchedulerExecutionWizard.Enabled = False
            BtnCopySchedulerExecution.Enabled = False
            BtnRemoveSchedulerExecution.Enabled = False
            BtnEditExecutionWizard.Enabled = False
            BtnBulkExecutionCreation.Enabled = False
        Else
            BtnAddSchedulerExecution.Enabled = True
            BtnAddSchedulerExecutionWizard.Enabled = True
            BtnCopySchedulerExecution.Enabled = True
            BtnRemoveSchedulerExecution.Enabled = True
            BtnEditExecutionWizard.Enabled = True
            BtnBulkExecutionCreation.Enabled = True
        End If

        LstExecutions.UnSelectAll()

    End Sub
    ''' <summary>
    ''' Starts the drag only with the left button and only once the pointer has moved more than 5
    ''' pixels on either axis from the press. For example, a press at (10,10) and a move to (16,10)
    ''' starts a drag. The list control itself is the drag data.
    ''' </summary>
    Private Sub DragMoveSchedulerViews(sender As Object, e As MouseEventArgs) Handles LstSchedulerViews.MouseMove
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        If ptStartSchedulerView <> Point.Empty AndAlso (Math.Abs(e.X - ptStartSchedulerView.X) > 5 OrElse Math.Abs(e.Y - ptStartSchedulerView.Y) > 5) Then
            Dim dne As System.Windows.Forms.DragDropEffects = LstSchedulerViews.DoDragDrop(sender, System.Windows.Forms.DragDropEffects.Move)
        End If
    End Sub
    ''' <summary>
    ''' Accepts the drop only when the drag data is this same list, so items cannot cross between
    ''' the two lists.
    ''' </summary>
    Private Sub DragOverSchedulerViews(sender As Object, e As DragEventArgs) Handles LstSchedulerViews.DragOver
        If e.Data.GetData(GetType(CheckedListBoxControl)) Is LstSchedulerViews Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Drop coordinates arrive in screen space and are converted to client space before the target
    ''' row is found. The dragged item is found again from the recorded start point. For example,
    ''' dragging A onto C in [A,B,C,D] gives Index 2; removing A leaves [B,C,D], and inserting at 2
    ''' gives [B,C,A,D].
    ''' </summary>
    Private Sub DragDropSchedulerViews(sender As Object, e As DragEventArgs) Handles LstSchedulerViews.DragDrop
        Try
            Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
            Dim pt As Point = New Point(e.X, e.Y)
            pt = lb.PointToClient(pt)
            Dim Index As Integer = lb.IndexFromPoint(pt)
            Dim obj As Object = lb.Items(lb.IndexFromPoint(ptStartSchedulerView))
            LstSchedulerViews.Items.Remove(obj)

            ' A drop below the last row gives -1, so the item goes to the end.
            If Index = -1 Then
                Select Case True
                    Case Else
                        lb.Items.Add(obj)
                End Select
            Else
                lb.Items.Insert(Index, obj)
            End If

            ' Repeats the move on the model with the view chosen at mouse-down. When Index is -1
            ' or past the end of the collection, the view is appended.
            Dim SchedSel As Boolean = vdmschedule.Schedule.Views.Remove(vdmschedule.SchedulerView)
            If Index <> -1 AndAlso Index < vdmschedule.Schedule.Views.Count Then
                vdmschedule.Schedule.Views.Insert(Index, vdmschedule.SchedulerView)
            Else
                vdmschedule.Schedule.Views.Add(vdmschedule.SchedulerView)
            End If

            LstSchedulerViews.SelectedIndex = Index
            ' Any exception ends the handler without a message.
            ptStartSchedulerView = Point.Empty
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Only fills the property grid when the executions list has focus, as FocusExecutions sets
    ''' CurrentLstSchedulerView.
    ''' </summary>
    Private Sub DragStartSchedulerExecutions(sender As Object, e As MouseEventArgs) Handles LstExecutions.MouseDown
        Dim Source As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
        ptStartSchedulerExecution = New Point(e.X, e.Y)
        Dim Index As Integer = Source.IndexFromPoint(ptStartSchedulerExecution)

        If Index = -1 Then
            ptStartSchedulerExecution = Point.Empty
            Exit Sub
        End If

        Try
            If CurrentLstSchedulerView Is LstExecutions Then
                ' With several rows selected, each selected name is matched to the first execution
                ' that has that job name, and all matches go to the grid together. SelectedObject
                ' is cleared first so the grid switches to the multi-object view.
                If LstExecutions.SelectedItems.Count > 1 Then
                    Dim SelectedExecutions As New List(Of Object)
                    For Each Item As Object In LstExecutions.SelectedItems
                        For Each SE As SchedulerExecution In vdmschedule.SchedulerView.Executions
                            If SE.JobName = Item.ToString Then
                                SelectedExecutions.Add(SE)
                                Exit For
                            End If
                        Next
                    Next
                    PropertyGridAll.SelectedObject = Nothing
                    PropertyGridAll.SelectedObjects = SelectedExecutions.ToArray
                Else
                    Dim obj As Object = Source.Items(Source.IndexFromPoint(ptStartSchedulerExecution))
                    If obj IsNot Nothing Then
                        For Each SE As SchedulerExecution In vdmschedule.SchedulerView.Executions
                            If SE.JobName = obj.ToString Then
                                PropertyGridAll.SelectedObject = SE
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub DragMoveSchedulerExecutions(sender As Object, e As MouseEventArgs) Handles LstExecutions.MouseMove
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        If ptStartSchedulerExecution <> Point.Empty AndAlso (Math.Abs(e.X - ptStartSchedulerExecution.X) > 5 OrElse Math.Abs(e.Y - ptStartSchedulerExecution.Y) > 5) Then
            Dim dne As System.Windows.Forms.DragDropEffects = LstExecutions.DoDragDrop(sender, System.Windows.Forms.DragDropEffects.Move)
        End If
    End Sub
    Private Sub DragOverSchedulerExecutions(sender As Object, e As DragEventArgs) Handles LstExecutions.DragOver
        If e.Data.GetData(GetType(CheckedListBoxControl)) Is LstExecutions Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Takes the execution from the collection by the start row's index, so the list and the
    ''' Executions collection must be in the same order. Then it applies the same remove-and-insert
    ''' move to both.
    ''' </summary>
    Private Sub DragDropSchedulerExecutions(sender As Object, e As DragEventArgs) Handles LstExecutions.DragDrop
        Try
            Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
            Dim pt As Point = New Point(e.X, e.Y)
            pt = lb.PointToClient(pt)
            Dim Index As Integer = lb.IndexFromPoint(pt)
            Dim obj As Object = lb.Items(lb.IndexFromPoint(ptStartSchedulerExecution))
            Dim sex As SchedulerExecution = vdmschedule.SchedulerView.Executions(lb.IndexFromPoint(ptStartSchedulerExecution))
            LstExecutions.Items.Remove(obj)

            If Index = -1 Then
                Select Case True
                    Case Else
                        Dim ItemSelected As Integer = lb.Items.Add(obj)
                End Select
            Else
                lb.Items.Insert(Index, obj)
            End If

            Dim SchedSel As Boolean = vdmschedule.SchedulerView.Executions.Remove(sex)
            ' Unlike the views handler, this inserts at Index without checking it against the
            ' collection's Count.
            If Index = -1 Then
                vdmschedule.SchedulerView.Executions.Add(sex)
            Else
                vdmschedule.SchedulerView.Executions.Insert(Index, sex)
            End If
            ptStartSchedulerExecution = Point.Empty
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Focus on the views list clears any execution selection, so a later execution press starts
    ''' from a clean state.
    ''' </summary>
    Private Sub FocusSchedulerViews(sender As Object, e As EventArgs) Handles LstSchedulerViews.GotFocus
        CurrentLstSchedulerView = LstSchedulerViews
        LstExecutions.UnSelectAll()
    End Sub
    Private Sub FocusExecutions(sender As Object, e As EventArgs) Handles LstExecutions.GotFocus
        CurrentLstSchedulerView = LstExecutions

    End Sub
    ''' <summary>
    ''' The dialog's Response string decides the outcome, not the returned DialogResult. Only "Yes"
    ''' clears the current view's visualization list and restores the default navigation captions.
    ''' </summary>
    Private Sub BtnDeleteVisualize_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteVisualize.ItemClick

        Dim YesNoBox As New VDMYesNoMessageBox
        YesNoBox.LabelControl1.Text = "Delete current Visualization?"
        YesNoBox.YesNoType = "DeleteFormulaItem"

        Dim Result As DialogResult = YesNoBox.ShowDialog()

        If YesNoBox.Response = "Yes" Then

            Dim CurrentView As ViewInfo = VDMCore.ViewManager.ReturnView

            CurrentView.Visualize = New ArrayList

            NavBarItemVisualize.Text = "Pivot/Chart"
            nbiVisualizeDesigner.Caption = "Pivot/Chart Designer"
            nbiVisualizeViewer.Caption = "Pivot/Chart Viewer"

        Else
            Return
        End If

    End Sub
    ''' <summary>
    ''' On "Yes", empties the finished report together with its sub-report links and sub-reports,
    ''' then restores the default captions.
    ''' </summary>
    Private Sub BtnDeleteFR_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles BtnDeleteFR.ItemClick
        Dim YesNoBox As New VDMYesNoMessageBox
        YesNoBox.LabelControl1.Text = "Delete current Finished Report?"
        YesNoBox.YesNoType = "DeleteFormulaItem"

        Dim Result As DialogResult = YesNoBox.ShowDialog()

        If YesNoBox.Response = "Yes" Then

            Dim CurrentView As ViewInfo = VDMCore.ViewManager.ReturnView

            CurrentView.FinishedReport = New ArrayList
            CurrentView.SubReportLinks = New List(Of SubReportLink)
            CurrentView.SubReports = New List(Of FRSubReport)

            NavBarItemFinishedReporting.Text = "Finished Reporting"
            nbiFinishedReportingDesigner.Caption = "Finished Report Designer"
            nbiFinishedReportingViewer.Caption = "Finished Report Viewer"

        Else
            Return
        End If

    End Sub
    ''' <summary>
    ''' Copies the checkbox state into the current view's RedactQuery flag.
    ''' </summary>
    Private Sub RedactQuery(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkRedactQuery.CheckedChanged
        If ChkRedactQuery.Checked = True Then
            VDMCore.ViewManager.View.RedactQuery = True
        Else
            VDMCore.ViewManager.View.RedactQuery = False
        End If

    End Sub
    ''' <summary>
    ''' Runs only when a command table file exists under CommandTablesDirectory, in a folder named
    ''' after the selected connection, as TableName.vdmct. Table is passed ByVal, so giving it a
    ''' fresh CTable changes nothing for the caller.
    ''' </summary>
    Private Sub AddSchemaColumns(Table As CTable)


        Dim Connection As ConnectionSchema = VDMCore.ConnectionManager.ReturnConnection(VDMCore.ConnectionManager.SelectedConnection)

        If File.Exists(VDMCore.ProfileManager.CommandTablesDirectory & "\" & VDMCore.ConnectionManager.SelectedConnection & "\" & Table.Name & ".vdmct") Then
            ' Do something with the existing file, such as read its content or perform an operation
            Table = New CTable With {.Name = Table.Name}
            Table.ReadCommandTable(VDMCore.ProfileManager.CommandTablesDirectory & "\" & VDMCore.ConnectionManager.SelectedConnection & "\" & Table.Name & ".vdmct")


            For i = 0 To Table.CValues.Count - 1
                Dim Field As New VDMField
                ' Oracle names are always wrapped in double quotes. Other databases get quotes
                ' only for names that contain a space. For example, Order Date becomes "Order
                ' Date" and Amount stays as it is.
                If Connection.DConnection.Type = "Oracle" Then
                    Field.FieldName = """" & Table.CValues(i).Name & """"

                Else
                    If Table.CValues(i).Name.Contains(" ") Then
                        Field.FieldName = """" & Table.CValues(i).Name & """"
                    Else
                        Field.FieldName = Table.CValues(i).Name
                    End If
                End If
                Field.DataTypeIndex = DataTypes.GetDataTypeIndex(Table.CValues(i).DataType)
            Next

            Dim Found As Boolean = False
            ' Replaces the first command table in the view whose name matches, case-insensitively.
            ' If no table matches, the view's list is left unchanged.
            For i = 0 To VDMCore.ViewManager.View.CommandTables.Count - 1
                If VDMCore.ViewManager.View.CommandTables(i).Name = Table.Name Then
                    VDMCore.ViewManager.View.CommandTables(i) = Table
                    Exit For

                End If
            Next

        End If


    End Sub

    ''' <summary>
    ''' Copies the checkbox state into the current view's EmbededCommandTables flag.
    ''' </summary>
    Private Sub CheckEmbeddedCTs(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles ChkEmbeddedCTs.CheckedChanged
        If ChkEmbeddedCTs.Checked = True Then
            VDMCore.ViewManager.View.EmbededCommandTables = True
        Else
            VDMCore.ViewManager.View.EmbededCommandTables = False

        End If
    End Sub
    ''' <summary>
    ''' Every cell edit in the view-of-views grid triggers a full refresh.
    ''' </summary>
    Private Sub PropertyGridVoVValueChanged(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridVoV.CellValueChanged
        VDMCore.RefreshViewOfViews()
    End Sub
    ''' <summary>
    ''' Reads the same .vdmct path that AddSchemaColumns uses. Each line is split on a separator,
    ''' and element 1 is the record tag, so every line needs at least one separator or the lookup
    ''' throws. Lines tagged "CD" split element 2 into five command value fields. Lines tagged "SFF"
    ''' set the value that is returned.
    ''' </summary>
    Private Function ReadODAICommandValues(TableName As String) As String
        Dim CurrentView As ViewInfo = VDMCore.ViewManager.ReturnView
        Dim CommandValues As New List(Of CommandValue)
        Dim SFromField As String = ""

        Dim Lines() As String = File.ReadAllLines(VDMCore.ProfileManager.CommandTablesDirectory + "\" + VDMCore.ConnectionManager.SelectedConnection + "\" + TableName + ".vdmct")

        For i As Integer = 0 To Lines.Count - 1
            Dim SLine() As String = Split(Lines(i), "Â´")

            Select Case SLine(1)
                Case "CD"
                    Dim CVariables() As String = Split(SLine(2), "Ã›")
                    Dim CommandValue As New CommandValue With {.Name = CVariables(0), .Description = CVariables(1),
                    .FieldName = CVariables(2), .DataType = CVariables(3), .FieldEndCharacter = CVariables(4)}
                    CommandValues.Add(CommandValue)
                Case "SFF"
                    SFromField = SLine(2).Replace("*", "ÃŽ")
            End Select

        Next

        ' Holds the last "SFF" line's text with each "*" replaced, or the empty string if the file
        ' has no such line.
        Return SFromField

    End Function
    Dim FadePictureBox As PictureBox
    ''' <summary>
    ''' Makes a white picture box that fills the form, creating it on the first call and reusing it
    ''' afterwards. BringToFront puts it above every other control.
    ''' </summary>
    Private Sub ShowFRFade()
        If FadePictureBox Is Nothing Then
            FadePictureBox = New PictureBox() With {.Name = "PicFRFade"}
            FadePictureBox.Dock = DockStyle.Fill
            FadePictureBox.BackColor = System.Drawing.Color.White
            MyBase.Controls.Add(FadePictureBox)
        End If
        FadePictureBox.Name = "PicFRFade"
        FadePictureBox.Dock = DockStyle.Fill
        FadePictureBox.BackColor = System.Drawing.Color.White
        MyBase.Controls.Add(FadePictureBox)
        FadePictureBox.Visible = True
        FadePictureBox.BringToFront()

    End Sub
End Class

End Namespace
