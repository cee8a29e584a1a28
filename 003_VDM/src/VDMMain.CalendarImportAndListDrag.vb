' Imports calendar appointments from an XML file into the form's scheduler storage, reloads that
' storage from SQL when the pointer enters the scheduler, and lets the user drag-reorder two
' checked lists (scheduler views and their executions) while keeping
' SchedulerVariables.ASJob.Views and SelectedASView.Executions in the same order as the lists.
' Mouse-down on the views list sets SchedulerVariables.SelectedASView and fills the executions
' list from it, and the execution handlers then rely on that view. Each list's MouseDown stores
' the press point, which its MouseMove uses to start a drag and its DragDrop uses to find the
' dragged item. GotFocus records which list is active, and executions MouseDown only updates the
' property grid when the executions list is the active one. Option Compare Text makes the name
' comparisons below (view names, job names, the "Yes" response) case-insensitive.
Option Compare Text

Imports System.IO
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Import Calendar"

    ''' <summary>
    ''' Reads the chosen file into a throwaway SchedulerDataStorage, copies every appointment except
    ''' deleted occurrences into SchedulerDataStorage1, then persists through SQL or ExportCalendar
    ''' and rebinds ASScheduler; any exception is logged with code 15261 instead of being raised.
    ''' </summary>
    Private Sub BtnImportCalendar_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnImportCalendar.ItemClick
        Try
            Dim opf As New OpenFileDialog()
            opf.InitialDirectory = GlobalVars.VDMSettings.CalendarLocation
            Dim returnValue As DialogResult = opf.ShowDialog()

            ' The non-short-circuit Or still gives the intended result: either an empty file name
            ' or a Cancel result ends the import with nothing changed.
            If opf.FileName = "" Or returnValue = DialogResult.Cancel Then
                Exit Sub
            End If

            ' If the chosen path does not exist nothing is imported, but the rebind at the end of
            ' the Try block still runs.
            If File.Exists(opf.FileName) Then
                ' FileShare.ReadWrite lets the file be opened even while another process has it
                ' open for writing.
                Dim fileStream As New FileStream(opf.FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                ' The seven custom field mappings are registered before LoadFromXml so that the
                ' loaded appointments expose the names that the copy loop reads, such as "Jobs"
                ' and "Failed".
                Dim sds As New SchedulerDataStorage
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Jobs", "DataFieldOne"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("Failed", "DataFieldTwo"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("LastRun", "DataFieldThree"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("FailedExecutions", "DataFieldFour"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("RunningFromService", "DataFieldFive"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedTimes", "DataFieldSix"))
                sds.Appointments.CustomFieldMappings.Add(New DevExpress.XtraScheduler.AppointmentCustomFieldMapping("CompletedStartTimes", "DataFieldSeven"))
                ' Finally closes the stream even when parsing throws; the exception then reaches
                ' the outer Catch and is logged.
                Try
                    sds.Appointments.LoadFromXml(fileStream)
                Finally
                    fileStream.Close()
                    fileStream.Dispose()
                End Try

                ' Deleted occurrences are skipped entirely. Changed occurrences become standalone
                ' Normal appointments, and every other type is recreated with its own type.
                For i = 0 To sds.Appointments.Count - 1
                    If sds.Appointments(i).Type <> AppointmentType.DeletedOccurrence Then
                        Dim newAppointment As Appointment

                        ' A changed occurrence keeps its own edited start, end, subject and status
                        ' as a separate Normal entry rather than being tied back to a pattern.
                        If sds.Appointments(i).Type = AppointmentType.ChangedOccurrence Then
                            'Occurrence
                            newAppointment = SchedulerDataStorage1.CreateAppointment(AppointmentType.Normal, sds.Appointments(i).Start, sds.Appointments(i).End, sds.Appointments(i).Subject)
                            newAppointment.StatusKey = sds.Appointments(i).StatusKey

                            ' Jobs and LastRun are copied directly, while the other five fields
                            ' are passed through SchedulerInfo.SetCustomField; the recurring and
                            ' non-recurring branches below repeat this same field order.
                            newAppointment.CustomFields("Jobs") = sds.Appointments(i).CustomFields("Jobs")
                            newAppointment.CustomFields("Failed") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("Failed"))
                            newAppointment.CustomFields("LastRun") = sds.Appointments(i).CustomFields("LastRun")
                            newAppointment.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("FailedExecutions"))
                            newAppointment.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("RunningFromService"))
                            newAppointment.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedTimes"))
                            newAppointment.CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedStartTimes"))

                            ' And evaluates all seven tests, and UpdateCustomFields receives the
                            ' file name and both appointments only when every field is Nothing,
                            ' for example when the file carries none of the mapped fields.
                            If newAppointment.CustomFields("Jobs") Is Nothing And newAppointment.CustomFields("Failed") Is Nothing And newAppointment.CustomFields("LastRun") Is Nothing And newAppointment.CustomFields("FailedExecutions") Is Nothing And newAppointment.CustomFields("RunningFromService") Is Nothing And newAppointment.CustomFields("CompletedTimes") Is Nothing And newAppointment.CustomFields("CompletedStartTimes") Is Nothing Then
                                UpdateCustomFields(opf.FileName, newAppointment, sds.Appointments(i))
                            End If

                            SchedulerDataStorage1.Appointments.Add(newAppointment)
                        Else
                            ' Type, start, end and subject come from the source, so a recurrence
                            ' pattern stays a pattern and the IsRecurring branch below applies to
                            ' it.
                            newAppointment = SchedulerDataStorage1.CreateAppointment(sds.Appointments(i).Type, sds.Appointments(i).Start, sds.Appointments(i).End, sds.Appointments(i).Subject)
                            newAppointment.StatusKey = sds.Appointments(i).StatusKey

                            ' Every RecurrenceInfo property is copied one by one from the source,
                            ' so the new pattern repeats on the same schedule as the original.
                            If newAppointment.IsRecurring Then
                                'Recurring; Lines display recurring event with Original Event attributes
                                newAppointment.RecurrenceInfo.AllDay = sds.Appointments(i).RecurrenceInfo.AllDay
                                newAppointment.RecurrenceInfo.DayNumber = sds.Appointments(i).RecurrenceInfo.DayNumber
                                newAppointment.RecurrenceInfo.Duration = sds.Appointments(i).RecurrenceInfo.Duration
                                newAppointment.RecurrenceInfo.End = sds.Appointments(i).RecurrenceInfo.End
                                newAppointment.RecurrenceInfo.FirstDayOfWeek = sds.Appointments(i).RecurrenceInfo.FirstDayOfWeek
                                newAppointment.RecurrenceInfo.Month = sds.Appointments(i).RecurrenceInfo.Month
                                newAppointment.RecurrenceInfo.OccurrenceCount = sds.Appointments(i).RecurrenceInfo.OccurrenceCount
                                newAppointment.RecurrenceInfo.Periodicity = sds.Appointments(i).RecurrenceInfo.Periodicity
                                newAppointment.RecurrenceInfo.Range = sds.Appointments(i).RecurrenceInfo.Range
                                newAppointment.RecurrenceInfo.Start = sds.Appointments(i).RecurrenceInfo.Start
                                newAppointment.RecurrenceInfo.Type = sds.Appointments(i).RecurrenceInfo.Type
                                newAppointment.RecurrenceInfo.WeekDays = sds.Appointments(i).RecurrenceInfo.WeekDays
                                newAppointment.RecurrenceInfo.WeekOfMonth = sds.Appointments(i).RecurrenceInfo.WeekOfMonth

                                newAppointment.CustomFields("Jobs") = sds.Appointments(i).CustomFields("Jobs")
                                newAppointment.CustomFields("Failed") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("Failed"))
                                newAppointment.CustomFields("LastRun") = sds.Appointments(i).CustomFields("LastRun")
                                newAppointment.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("FailedExecutions"))
                                newAppointment.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("RunningFromService"))
                                newAppointment.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedTimes"))
                                newAppointment.CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedStartTimes"))

                                If newAppointment.CustomFields("Jobs") Is Nothing And newAppointment.CustomFields("Failed") Is Nothing And newAppointment.CustomFields("LastRun") Is Nothing And newAppointment.CustomFields("FailedExecutions") Is Nothing And newAppointment.CustomFields("RunningFromService") Is Nothing And newAppointment.CustomFields("CompletedTimes") Is Nothing And newAppointment.CustomFields("CompletedStartTimes") Is Nothing Then
                                    UpdateCustomFields(opf.FileName, newAppointment, sds.Appointments(i))
                                End If
                            Else
                                'Non-Recurring
                                newAppointment.AllDay = sds.Appointments(i).AllDay
                                newAppointment.Duration = sds.Appointments(i).Duration
                                newAppointment.End = sds.Appointments(i).End
                                newAppointment.Start = sds.Appointments(i).Start

                                newAppointment.CustomFields("Jobs") = sds.Appointments(i).CustomFields("Jobs")
                                newAppointment.CustomFields("Failed") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("Failed"))
                                newAppointment.CustomFields("LastRun") = sds.Appointments(i).CustomFields("LastRun")
                                newAppointment.CustomFields("FailedExecutions") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("FailedExecutions"))
                                newAppointment.CustomFields("RunningFromService") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("RunningFromService"))
                                newAppointment.CustomFields("CompletedTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedTimes"))
                                newAppointment.CustomFields("CompletedStartTimes") = SchedulerInfo.SetCustomField(sds.Appointments(i).CustomFields("CompletedStartTimes"))

                                If newAppointment.CustomFields("Jobs") Is Nothing And newAppointment.CustomFields("Failed") Is Nothing And newAppointment.CustomFields("LastRun") Is Nothing And newAppointment.CustomFields("FailedExecutions") Is Nothing And newAppointment.CustomFields("RunningFromService") Is Nothing And newAppointment.CustomFields("CompletedTimes") Is Nothing And newAppointment.CustomFields("CompletedStartTimes") Is Nothing Then
                                    UpdateCustomFields(opf.FileName, newAppointment, sds.Appointments(i))
                                End If
                            End If
                            ' Both non-changed branches reach this single Add, so normal and
                            ' recurring appointments are stored the same way.
                            SchedulerDataStorage1.Appointments.Add(newAppointment)
                        End If
                    End If
                Next
                ' With SQL enabled, the form's storage is replaced by a new empty instance before
                ' UpdateSchedulerSQL runs; otherwise SchedulerVariables.ExportCalendar is called.
                If VDMSettings.SchedulerUseSQL Then
                    SchedulerDataStorage1 = New SchedulerDataStorage
                    UpdateSchedulerSQL()
                Else
                    SchedulerVariables.ExportCalendar()
                End If
            End If
            ' This sits outside the File.Exists block, so the scheduler is rebound and refreshed
            ' even when no file was read.
            ASScheduler.DataStorage = SchedulerDataStorage1
            ASScheduler.RefreshData()
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Importing Calendar file. " & ex.Message, False, "", "Error", 15261, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Each time the pointer enters the scheduler with SQL enabled, the data is reloaded and the
    ''' appointments are rebound to the "Appointments" member of SchedulerInfo.SchedulerData;
    ''' failures are logged with code 15262.
    ''' </summary>
    Private Sub ASScheduler_MouseEnter(sender As Object, e As EventArgs) Handles ASScheduler.MouseEnter
        Try
            If GlobalVars.VDMSettings.SchedulerUseSQL Then
                SchedulerInfo.LoadData(True)
                SchedulerDataStorage1.Appointments.DataSource = SchedulerInfo.SchedulerData
                SchedulerDataStorage1.Appointments.DataMember = "Appointments"
            End If
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error Refreshing Calendar. " & ex.Message, False, "", "Error", 15262, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Set in CellValueChanging, while the edit is still in progress, so it holds the
    ''' SchedulerConnection value from before the current edit of that row.
    ''' </summary>
    Private PreviousSchedulerCon As String
    Private Sub PropertyGridSettings_CellValueChanging(sender As Object, e As DevExpress.XtraVerticalGrid.Events.CellValueChangedEventArgs) Handles PropertyGridSettings.CellValueChanging
        If e.Row.Name = "rowSchedulerConnection" Then
            PreviousSchedulerCon = GlobalVars.VDMSettings.SchedulerConnection
        End If
    End Sub

#Region "Scheduler Drag/Drop"

    ''' <summary>
    ''' Records the press point and selects the clicked view. That view is shown in PropertyGridAll,
    ''' becomes SchedulerVariables.SelectedASView, and its executions fill LstExecutions with each
    ''' job name and its enabled state as the check mark.
    ''' </summary>
    Private Sub LstSchedulerViews_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LstSchedulerViews.MouseDown
        Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
        p = New Point(e.X, e.Y)
        ' Pressing on empty space clears the stored point, so MouseMove cannot start a drag and
        ' DragDrop has no source item.
        If lb.IndexFromPoint(p) = -1 Then
            p = Point.Empty
        Else
            Dim item As Object = lb.Items(lb.IndexFromPoint(p))

            For Each v As SchedulerView In SchedulerVariables.ASJob.Views
                ' The first view whose name matches the item text wins, and with Option Compare
                ' Text "Daily" matches "DAILY".
                If Not item Is Nothing AndAlso v.View = item.ToString Then
                    PropertyGridAll.SelectedObject = v
                    SchedulerVariables.SelectedASView = v

                    LstExecutions.Items.Clear()
                    For Each ex As SchedulerExecution In v.Executions
                        LstExecutions.Items.Add(ex.JobName, ex.Enabled)
                    Next
                    Exit For
                End If
            Next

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

            ' Clears any leftover selection in the freshly filled executions list so the execution
            ' buttons act on nothing stale.
            LstExecutions.UnSelectAll()
        End If
    End Sub
    Private Sub LstSchedulerViews_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LstSchedulerViews.MouseMove
        ' A drag starts only with the left button down, a stored press point, and a move of more
        ' than 5 pixels on either axis; a press at (10,10) moved to (16,10) gives 6 > 5 and starts
        ' it, while (14,13) does not.
        If e.Button = MouseButtons.Left AndAlso p <> Point.Empty AndAlso (Math.Abs(e.X - p.X) > 5 OrElse Math.Abs(e.Y - p.Y) > 5) Then
            LstSchedulerViews.DoDragDrop(sender, DragDropEffects.Move)
        End If
    End Sub
    Private Sub LstSchedulerViews_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles LstSchedulerViews.DragOver
        ' The drag data is the list control itself, so only drags that started in this same list
        ' are accepted; this restricts the operation to reordering within the list.
        If e.Data.GetData(GetType(CheckedListBoxControl)) Is LstSchedulerViews Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Drop coordinates arrive in screen space and are converted to client space before
    ''' hit-testing. The dragged item is found from the press point, moved in the list, and then
    ''' SelectedASView is moved to the same position in ASJob.Views. Any exception is swallowed.
    ''' </summary>
    Private Sub LstSchedulerViews_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles LstSchedulerViews.DragDrop
        Try
            Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
            Dim pt As Point = New Point(e.X, e.Y)
            pt = lb.PointToClient(pt)
            Dim index As Integer = lb.IndexFromPoint(pt)
            ' The source item comes from the press point, not the current selection, so it is the
            ' item under the original mouse-down.
            Dim item = lb.Items(lb.IndexFromPoint(p))
            LstSchedulerViews.Items.Remove(item)
            If index = -1 Then
                lb.Items.Add(item)
            Else
                lb.Items.Insert(index, item)
            End If
            SchedulerVariables.ASJob.Views.Remove(SchedulerVariables.SelectedASView)
            ' The target index was measured before removal. With views A,B,C and A dropped on C
            ' (index 2), the list becomes B,C,A, and the collection now has 2 items, so 2 >= 2
            ' appends A to keep both orders equal.
            If index = -1 OrElse index >= SchedulerVariables.ASJob.Views.Count Then
                SchedulerVariables.ASJob.Views.Add(SchedulerVariables.SelectedASView)
            Else
                SchedulerVariables.ASJob.Views.Insert(index, SchedulerVariables.SelectedASView)
            End If
            ' Dropping below the last item leaves index at -1, which clears the selection.
            LstSchedulerViews.SelectedIndex = index
            p = Point.Empty
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the press point for dragging. The property grid changes only when the executions
    ''' list was the last to gain focus: with several items selected it shows every matching
    ''' execution, otherwise it shows the one under the pointer. Errors are ignored.
    ''' </summary>
    Private Sub LstExecutions_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LstExecutions.MouseDown
        Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
        p2 = New Point(e.X, e.Y)
        If lb.IndexFromPoint(p2) = -1 Then
            p2 = Point.Empty
        Else
            Try
                If SelectedASList Is LstExecutions Then
                    If LstExecutions.SelectedItems.Count > 1 Then
                        Dim Jobs As New List(Of Object)
                        For Each item In LstExecutions.SelectedItems
                            ' Each selected name maps to the first execution of SelectedASView
                            ' with that job name, so two executions with the same name both
                            ' resolve to the first.
                            For Each ex As SchedulerExecution In SchedulerVariables.SelectedASView.Executions
                                If ex.JobName = item.ToString Then
                                    Jobs.Add(ex)
                                    Exit For
                                End If
                            Next
                        Next

                        ' SelectedObject is cleared before SelectedObjects is assigned so the grid
                        ' switches to the multi-object set.
                        PropertyGridAll.SelectedObject = Nothing
                        PropertyGridAll.SelectedObjects = Jobs.ToArray
                    Else
                        Dim item As Object = lb.Items(lb.IndexFromPoint(p2))
                        If Not item Is Nothing Then
                            For Each ex As SchedulerExecution In SchedulerVariables.SelectedASView.Executions
                                If ex.JobName = item.ToString Then
                                    PropertyGridAll.SelectedObject = ex
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
    Private Sub LstExecutions_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles LstExecutions.MouseMove
        ' Uses the same left-button and more-than-5-pixel rule as the views list, but based on
        ' this list's own press point.
        If e.Button = MouseButtons.Left AndAlso p2 <> Point.Empty AndAlso (Math.Abs(e.X - p2.X) > 5 OrElse Math.Abs(e.Y - p2.Y) > 5) Then
            LstExecutions.DoDragDrop(sender, DragDropEffects.Move)
        End If
    End Sub
    Private Sub LstExecutions_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles LstExecutions.DragOver
        If e.Data.GetData(GetType(CheckedListBoxControl)) Is LstExecutions Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    Private Sub LstExecutions_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles LstExecutions.DragDrop
        Try
            Dim lb As CheckedListBoxControl = TryCast(sender, CheckedListBoxControl)
            Dim pt As Point = New Point(e.X, e.Y)
            pt = lb.PointToClient(pt)
            Dim index As Integer = lb.IndexFromPoint(pt)
            Dim item = lb.Items(lb.IndexFromPoint(p2))
            ' The execution is taken by the same index as the list item, which depends on
            ' LstExecutions and SelectedASView.Executions being in the same order; the view
            ' MouseDown fill and this handler both keep them aligned.
            Dim ex As SchedulerExecution = SchedulerVariables.SelectedASView.Executions.Item(lb.IndexFromPoint(p2))
            LstExecutions.Items.Remove(item)
            If index = -1 Then
                lb.Items.Add(item)
            Else
                lb.Items.Insert(index, item)
            End If

            ' The collection is updated with the same remove-then-insert or append as the list, so
            ' position index holds the same execution in both.
            SchedulerVariables.SelectedASView.Executions.Remove(ex)
            If index = -1 Then
                SchedulerVariables.SelectedASView.Executions.Add(ex)
            Else
                SchedulerVariables.SelectedASView.Executions.Insert(index, ex)
            End If
            p2 = Point.Empty
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Holds whichever of the two lists last received focus; LstExecutions_MouseDown checks it
    ''' before changing the property grid.
    ''' </summary>
    Dim SelectedASList As CheckedListBoxControl
    Private Sub LstSchedulerViews_GotFocus(sender As Object, e As EventArgs) Handles LstSchedulerViews.GotFocus
        SelectedASList = LstSchedulerViews
        ' Focusing the views list clears the execution selection, so a later multi-select starts
        ' from nothing.
        LstExecutions.UnSelectAll()
    End Sub
    Private Sub LstExecutions_GotFocus(sender As Object, e As EventArgs) Handles LstExecutions.GotFocus
        SelectedASList = LstExecutions
    End Sub

#End Region

    ''' <summary>
    ''' Asks for confirmation first, and only a "Yes" response replaces the Visualize list with a
    ''' new empty ArrayList and resets the nav bar captions to their defaults.
    ''' </summary>
    Private Sub BtnDeleteVisualize_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeleteVisualize.ItemClick
        Dim ynmb As New VDMYesNoMessageBox
        ynmb.LabelControl1.Text = "Are you sure you'd like to delete your Visualization?  This action can not be undone."
        ynmb.YesNoType = "Delete Visualize"
        ynmb.ShowDialog()

        If ynmb.Response = "Yes" Then
            GlobalVars.RunInfo.ReturnView.Visualize = New ArrayList()
            NavBarItemVisualize.Text = "Visualize"
            nbiVisualizeDesigner.Caption = "Visualize Designer"
            nbiVisualizeViewer.Caption = "Visualize Viewer"
        End If
    End Sub

End Class
