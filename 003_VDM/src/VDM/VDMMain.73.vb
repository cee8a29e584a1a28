' Handles the ribbon form's search button, the ordered list of job names that makes up a master
' job, and the finished-report designer. A search click first rebuilds the statement. It then
' either starts a search or, on the master job page, turns the master job file into queued
' executions: the list is written to that file when a save-as is requested, each line of the file
' is opened as a job, and the enabled executions of enabled views are added to the scheduler queue
' before the configuration is saved. The job-name list is reordered by dragging. Mouse-down
' records the item, mouse-move starts a move that carries the source index as text, and drop
' removes the item and reinserts it at the target index. Report generation copies the filtered
' binding table into a new data set and opens a fresh report on it in the designer.
Option Compare Text

Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.Data.Odbc
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Security.AccessControl
Imports DevExpress.XtraReports.UI
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraEditors
Imports Oracle.ManagedDataAccess.Types
Imports U2.Data.Client
Imports DevExpress.DataAccess
Imports DevExpress.XtraVerticalGrid
Imports InterSystems.Data
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.ServiceProcess
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraCharts.Designer

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "Variables"
    ''' <summary>
    ''' Text of the job-name entry under the pointer at the last mouse-down; the mouse-move handler
    ''' starts a drag only when it is non-empty.
    ''' </summary>
    Private dragnamespace As String
    Private readytodrag As Boolean
#End Region

#Region "Buttons"

    ''' <summary>
    ''' Dispatches on the selected navigation page: the auto scheduler page searches directly, the
    ''' master job page queues jobs from the master job file, and any other page counts a view
    ''' search before searching.
    ''' </summary>
    Private Sub btnSearch_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSearch.ItemClick
        Dim apply As Boolean = btnApplyFilterGroup.Focus()
        ' SetAndCreateStatement runs before the page check, so it happens on every page, including
        ' the master job branches that never call VDMInitiateSearch.
        SetAndCreateStatement()
        If NavigationFrameMain.SelectedPage Is NavPageAutoScheduler Then
            VDMInitiateSearch()
        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then
            ' A master job is not started while the finished reporting or visualize form is open;
            ' the user only gets a message.
            If Forms.FinishedReporting.Visible Or Forms.Visualize.Visible Then
                XtraMessageBox.Show(LanguageText(352418))
            Else
                ' Three cases. A saved location with no save-as request runs the existing file as
                ' it is. A save-as request first rewrites the file from the list, asking for a
                ' path when none is set. Otherwise a message is shown.
                If VDMSettings.MasterJobLocation <> "" And Not VDMSettings.SaveAsConfig Then
                    ' Each line of the master job file names one job; the prefix text is stripped
                    ' before opening, and the same stripped value becomes the queued job's name.
                    For Each item As String In System.IO.File.ReadAllLines(VDMSettings.MasterJobLocation)
                        Dim j As New SchedulerJob
                        j.Open(item.Replace(LanguageText(375404), ""))
                        For Each v As SchedulerView In j.Views
                            ' Only enabled executions of enabled views are queued, and
                            ' ExecutionsAdded counts each one, so a job with two enabled views of
                            ' three enabled executions each adds six.
                            If v.Enabled Then
                                For Each x As SchedulerExecution In v.Executions
                                    If x.Enabled Then
                                        Dim AQJ As New ASQueueJob
                                        AQJ.Job = x
                                        AQJ.Job.SSJobName = item.Replace(LanguageText(375404), "")
                                        VDMSettings.CurrentSchedulerConfig.SchedulerQueue.Jobs.Add(AQJ)
                                        VDMLicensing.ExecutionsAdded += 1
                                    End If
                                Next
                            End If
                        Next
                    Next
                    ' MasterJobsRan rises once per run however many jobs were queued; the
                    ' configuration is then flagged as a master job, given the scheduler label's
                    ' caption as its calendar status, and saved.
                    VDMLicensing.MasterJobsRan += 1
                    VDMSettings.CurrentSchedulerConfig.MasterJob = True
                    VDMSettings.CurrentSchedulerConfig.CalendarStatus = LblASInfo.Caption
                    SaveConfig(False)
                ElseIf VDMSettings.SaveAsConfig = True Then
                    If VDMSettings.MasterJobLocation <> "" Then
                        Dim masterjob As String = ""
                        ' Builds the file body: every entry gets the prefix text and all but the
                        ' last are followed by the separator text, so entries A, B, C give prefix
                        ' A separator prefix B separator prefix C, with nothing trailing.
                        For i As Integer = 0 To lstJobNames.Items.Count - 1
                            If i = lstJobNames.Items.Count - 1 Then
                                masterjob &= LanguageText(375404) & lstJobNames.Items(i).ToString
                            Else
                                masterjob &= LanguageText(375404) & lstJobNames.Items(i).ToString & LanguageText(12905)
                            End If
                        Next
                        Try
                            Dim writer As System.IO.StreamWriter
                            ' False means overwrite, so the file holds only the current list.
                            writer = New System.IO.StreamWriter(VDMSettings.MasterJobLocation, False)
                            writer.WriteLine(masterjob)
                            writer.Close()
                            VDMLicensing.MasterJobsSaved += 1
                            btnSearch.Enabled = True
                            ' The save-as request is cleared once the file is written, so the next
                            ' click with this location takes the plain run branch.
                            VDMSettings.SaveAsConfig = False
                            ' The file just written is read back instead of reusing the list, so
                            ' the queued jobs match what is stored on disk.
                            For Each item As String In System.IO.File.ReadAllLines(VDMSettings.MasterJobLocation)
                                Dim j As New SchedulerJob
                                j.Open(item.Replace(LanguageText(375404), ""))
                                For Each v As SchedulerView In j.Views
                                    If v.Enabled Then
                                        For Each x As SchedulerExecution In v.Executions
                                            If x.Enabled Then
                                                Dim AQJ As New ASQueueJob
                                                AQJ.Job = x
                                                AQJ.Job.SSJobName = item.Replace(LanguageText(375404), "")
                                                VDMSettings.CurrentSchedulerConfig.SchedulerQueue.Jobs.Add(AQJ)
                                                VDMLicensing.ExecutionsAdded += 1
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                            VDMLicensing.MasterJobsRan += 1
                            VDMSettings.CurrentSchedulerConfig.MasterJob = True
                            VDMSettings.CurrentSchedulerConfig.CalendarStatus = LblASInfo.Caption
                            SaveConfig(False)
                        Catch ex As Exception
                            ' Any failure in writing, reading or opening a job lands here. It is
                            ' logged with code 3144 and the exception message, and jobs queued
                            ' before the failure stay queued.
                            VDMSettings.SchedulerLogging(VDMSettings.SchedulerLogSource, VDMSettings.CurrentSchedulerConfig.View.ViewName, LanguageText(375433) & ex.Message, False, "", LanguageText(1749), 3144, VDMSettings.CurrentConnections.ReturnConnection(VDMSettings.CurrentConnections.SelectedConnection))
                            XtraMessageBox.Show(LanguageText(375499), LanguageText(1749))
                        End Try
                    Else
                        ' No location yet, so a save dialog asks for one, starting in the user's
                        ' auto scheduler folder.
                        sfdMasterJob.Filter = VDMSettings.FilterMasterJobs & LanguageText(375550)
                        sfdMasterJob.InitialDirectory = VDMSettings.UserPreferences.AutoSchedulerDirectory
                        sfdMasterJob.FileName = VDMSettings.MasterJobLocation
                        Dim saveResult As DialogResult = sfdMasterJob.ShowDialog
                        ' The location takes the dialog's file name before the cancel check;
                        ' Cancel then ends the click without writing anything.
                        VDMSettings.MasterJobLocation = sfdMasterJob.FileName
                        If saveResult = Windows.Forms.DialogResult.Cancel Then
                            Exit Sub
                        End If
                        If VDMSettings.MasterJobLocation <> "" Then
                            Dim masterjob As String = ""
                            For i As Integer = 0 To lstJobNames.Items.Count - 1
                                If i = lstJobNames.Items.Count - 1 Then
                                    masterjob &= LanguageText(375404) & lstJobNames.Items(i).ToString
                                Else
                                    masterjob &= LanguageText(375404) & lstJobNames.Items(i).ToString & LanguageText(12905)
                                End If
                            Next
                            Try
                                Dim writer As System.IO.StreamWriter
                                ' This constructor overwrites an existing file, the same as the
                                ' False argument in the branch above.
                                writer = New System.IO.StreamWriter(sfdMasterJob.FileName)
                                writer.WriteLine(masterjob)
                                writer.Close()
                                VDMLicensing.MasterJobsSaved += 1
                                ' Unlike the branch above, SaveAsConfig and the search button's
                                ' state are left unchanged here.
                                For Each item As String In System.IO.File.ReadAllLines(VDMSettings.MasterJobLocation)
                                    Dim j As New SchedulerJob
                                    j.Open(item.Replace(LanguageText(375404), ""))
                                    For Each v As SchedulerView In j.Views
                                        If v.Enabled Then
                                            For Each x As SchedulerExecution In v.Executions
                                                If x.Enabled Then
                                                    Dim AQJ As New ASQueueJob
                                                    AQJ.Job = x
                                                    AQJ.Job.SSJobName = item.Replace(LanguageText(375404), "")
                                                    VDMSettings.CurrentSchedulerConfig.SchedulerQueue.Jobs.Add(AQJ)
                                                    VDMLicensing.ExecutionsAdded += 1
                                                End If
                                            Next
                                        End If
                                    Next
                                Next
                                VDMLicensing.MasterJobsRan += 1
                                VDMSettings.CurrentSchedulerConfig.MasterJob = True
                                VDMSettings.CurrentSchedulerConfig.CalendarStatus = LblASInfo.Caption
                                SaveConfig(False)
                            Catch ex As Exception
                                ' Same handling as the branch above, logged with code 3145 instead
                                ' of 3144.
                                VDMSettings.SchedulerLogging(VDMSettings.SchedulerLogSource, VDMSettings.CurrentSchedulerConfig.View.ViewName, LanguageText(375433) & ex.Message, False, "", LanguageText(1749), 3145, VDMSettings.CurrentConnections.ReturnConnection(VDMSettings.CurrentConnections.SelectedConnection))
                                Dim result As DialogResult = XtraMessageBox.Show(LanguageText(375499), LanguageText(1749))
                            End Try
                        Else
                            ' Reached when the dialog closes without Cancel but returns an empty
                            ' file name.
                            XtraMessageBox.Show(LanguageText(375609), LanguageText(375682))
                        End If
                    End If
                Else
                    ' Neither a saved location nor a save-as request, so nothing is queued.
                    Dim result As DialogResult = XtraMessageBox.Show(LanguageText(385570), LanguageText(385655))
                End If
            End If
        Else
            ' Any other page counts a view search and clears the configuration type before
            ' searching.
            VDMLicensing.ViewsSearched += 1
            VDMSettings.CurrentSchedulerConfig.Type = ""
            VDMInitiateSearch()
        End If

    End Sub

    ''' <summary>
    ''' Removes the selected entry; any exception is swallowed, so the click then leaves the list as
    ''' it was.
    ''' </summary>
    Private Sub btnRemoveMasterJob_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRemoveMasterJob.ItemClick
        Try
            lstJobNames.Items.Remove(lstJobNames.SelectedItem)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub NavFrameAS_SelectedPageChanged(ByVal sender As Object, ByVal e As DevExpress.XtraBars.Navigation.SelectedPageChangedEventArgs) Handles NavFrameAS.SelectedPageChanged
    End Sub
#End Region

#Region "Drag and Drop Events"

    ''' <summary>
    ''' Completes the move started in the mouse-move handler by taking the item out and reinserting
    ''' it at the index under the drop point.
    ''' </summary>
    Private Sub lstJobNames_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragDrop
        ' Ensure that the list item index is contained in the data.
        If e.Data.GetDataPresent(DataFormats.Text) Then

            Dim draggedIndex As Integer
            ' The drag data is the source index as text; a payload that does not parse as an
            ' integer is ignored.
            If Not Integer.TryParse(CStr(e.Data.GetData(DataFormats.Text)), draggedIndex) Then Exit Sub
            Dim dropPoint As Point = lstJobNames.PointToClient(New Point(e.X, e.Y))
            Dim targetIndex As Integer = lstJobNames.IndexFromPoint(dropPoint)

            ' -1 means the drop point is not over any item, and the list is left unchanged.
            If targetIndex <> -1 Then
                ' Remove the dragged item
                Dim draggedItem As Object = lstJobNames.Items(draggedIndex)
                ' Removing first and then inserting at the target index moves the item. With A, B,
                ' C, dragging index 0 onto index 2 gives B, C and then A at index 2, so B, C, A.
                ' Dragging index 2 onto 0 gives C, A, B.
                lstJobNames.Items.Remove(draggedItem)

                ' Insert item into new position
                lstJobNames.Items.Insert(targetIndex, draggedItem)

                ' Select the dragged item
                lstJobNames.SetSelected(targetIndex, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Accepts any effect on entry; DragOver narrows it to Move when text data is present.
    ''' </summary>
    Private Sub lstJobNames_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragEnter
        Try
            e.Effect = DragDropEffects.All
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gives live feedback while dragging by marking the item under the pointer as the target.
    ''' </summary>
    Private Sub lstJobNames_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragOver

        Try
            If e.Data.GetDataPresent(DataFormats.Text) Then
                e.Effect = DragDropEffects.Move
                ' A payload that cannot be converted to Integer throws here, and the catch leaves
                ' the Move effect already set.
                Dim draggedIndex As Integer = CType(e.Data.GetData(DataFormats.Text), Integer)
                Dim overPoint As Point = lstJobNames.PointToClient(New Point(e.X, e.Y))
                Dim targetIndex As Integer = lstJobNames.IndexFromPoint(overPoint)

                ' Selecting the item under the pointer shows where the drop will land.
                If targetIndex <> -1 Then
                    lstJobNames.SetSelected(targetIndex, True)
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Records where the press happened and which entry it hit, which mouse-move needs before it
    ''' can start a drag.
    ''' </summary>
    Private Sub lstJobNames_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstJobNames.MouseDown

        ' The mouse-down point is the origin for the drag threshold in the mouse-move handler.
        mousedownpoint = e.Location
        Dim targetIndex As Integer = lstJobNames.IndexFromPoint(e.Location)

        If targetIndex <> -1 Then
            lstJobNames.SelectedIndex = targetIndex
            dragnamespace = lstJobNames.SelectedItem
            readytodrag = True
        End If

    End Sub

    ''' <summary>
    ''' Starts a move drag once the left button is held and the pointer has moved away from the
    ''' mouse-down point.
    ''' </summary>
    Private Sub lstJobNames_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstJobNames.MouseMove
        ' Do the drag-drop if the left mouse button is down.
        If e.Button = MouseButtons.Left Then
            ' dragnamespace is only set when a mouse-down hits an item, so pressing on empty space
            ' never starts a drag.
            If dragnamespace = "" Then Exit Sub

            ' See if the mouse has moved sufficiently far to trigger a drag.
            Dim dx As Integer = e.X - mousedownpoint.X
            Dim dy As Integer = e.Y - mousedownpoint.Y
            ' Any move of at least one pixel on either axis starts the drag; for example, dx 1
            ' with dy 0 passes.
            If Math.Abs(dx) < 1 AndAlso Math.Abs(dy) < 1 Then Exit Sub

            ' See if a value is being dragged.
            Dim targetIndex As Integer = (lstJobNames.IndexFromPoint(e.Location))
            ' The index sent is that of the item under the current pointer, which the drop handler
            ' parses and moves.
            If targetIndex <> -1 Then
                ' Perform the drag-and-drop as a move.
                Dim drop_targets As DragDropEffects = lstJobNames.DoDragDrop(targetIndex.ToString(), DragDropEffects.Move)
            End If
        End If

    End Sub

#End Region

#Region "Reporting Functions"


    ''' <summary>
    ''' Shows the finished reporting form and counts each opening.
    ''' </summary>
    Private Sub ShowFinishedReportsDesigner()

        Forms.FinishedReporting.Show()
        VDMLicensing.FinishedReportsDesigner += 1

    End Sub

    ''' <summary>
    ''' Builds a new report on a snapshot of the filtered results and opens it in the finished
    ''' reporting designer, together with the current view's finished report table.
    ''' </summary>
    Private Sub GenerateFinishedReport()

        Dim PublishView As ViewInfo = VDMSettings.CurrentSchedulerConfig.ReturnView

        Dim NewReport As XtraReport = New XtraReport

        ' Copy gives a separate table with schema and rows, so renaming it and adding it to the
        ' new data set leaves the bound filtered table untouched; a table can belong to only one
        ' data set.
        Dim CloneTable As DataTable = VDMSettings.CurrentConnections.BindingTableFiltered.Copy
        CloneTable.TableName = LanguageText(18175)
        Dim DS As DataSet = New DataSet With {.DataSetName = LanguageText(83377)}
        DS.Tables.Add(CloneTable)

        Forms.FinishedReporting.UpdateReportDatasources(DS, PublishView.FinishedReportDatatable, NewReport, PublishView)
        NewReport.DisplayName = IO.Path.GetFileNameWithoutExtension(VDMSettings.FinishedReportOverride)
        ' The display name comes from the override path's file name without extension, and an
        ' empty override falls back to a default text.
        If VDMSettings.FinishedReportOverride = "" Then NewReport.DisplayName = LanguageText(80199)
        ' DataMember uses the same name given to the copied table, which binds the report to it.
        NewReport.DataMember = LanguageText(18175)
        Forms.FinishedReporting.ReportDesigner1.OpenReport(NewReport)

    End Sub


#End Region

End Class
End Namespace
