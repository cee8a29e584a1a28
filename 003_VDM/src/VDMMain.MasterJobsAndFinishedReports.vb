' Maintains master jobs, which are files of "!!MasterJobs!!"-prefixed job paths, and opens the
' Finished Reports designer for the current view. The list box holds the job paths of the open
' master job. Drag-and-drop reorders them, and double-click or the remove button deletes them; any
' of these sets MasterJobEdited. On the Master Job page, the Search button writes the list back to
' disk when it has been edited, asking for a path if none is known. It then rereads the file,
' queues every enabled execution into RunInfo.SchedulerQueue and calls ProcASJob.
' OpenFinishedReport chooses between loading a saved report, saving the view first, or asking to
' search, based on which data tables have rows. Option Compare Text makes "=" and "<>" on strings
' here case-insensitive, but String.Replace stays case-sensitive.
Option Compare Text

Imports DevExpress.XtraBars.Navigation
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports System.IO

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Returns the Master Job page to its empty state. With SelectedMasterJob empty and
    ''' MasterJobEdited False, a Search on this page falls through to the "select a Master Job"
    ''' message until both are set again.
    ''' </summary>
    Private Sub ResetFormMasterJob()

        OpenFileDialogAS.FileName = ""
        OpenFileDialogMasterJob.FileName = ""


        Me.Text = GlobalVars.ApplicationName & "Master Job"

        Me.lstJobNames.Items.Clear()
        GlobalVars.SelectedMasterJob = ""
        GlobalVars.MasterJobEdited = False

    End Sub

    ''' <summary>
    ''' Appends to lstJobNames without clearing it, so callers reset the form first. Each line is
    ''' split on "!!". For "!!MasterJobs!!C:\Jobs\Daily" this gives ["", "MasterJobs",
    ''' "C:\Jobs\Daily"], and fields(2) is added. Lines without the marker in the second field are
    ''' skipped. A path that itself contained "!!" would be cut at that point.
    ''' </summary>
    Private Sub PopulateMasterJobForm()

        Try
            Dim lines() As String = File.ReadAllLines(OpenFileDialogMasterJob.FileName)

            Dim fileCount As Integer

            For fileCount = 0 To lines.Count - 1

                Dim line As String = lines(fileCount)
                Dim fields() As String = Split(line, "!!", -1, CompareMethod.Text)

                ' The length check keeps fields(2) in range for short or blank lines. Under Option
                ' Compare Text, "masterjobs" in any case also matches.
                If fields.Length > 2 AndAlso fields(1) = "MasterJobs" Then
                    lstJobNames.Items.Add(fields(2))
                End If

            Next
        Catch ex As Exception
            ' A read failure such as a missing file is logged with code 3143. Items added before
            ' the failure stay in the list.
            WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error populating Master Job form. " & ex.Message, False, "", "Error", 3143, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

        End Try
    End Sub

    ''' <summary>
    ''' With nothing selected, SelectedIndex is -1 and RemoveAt throws. The exception is swallowed,
    ''' so MasterJobEdited is left unchanged in that case.
    ''' </summary>
    Private Sub LstJobNames_DoubleClick(sender As Object, e As EventArgs) Handles lstJobNames.DoubleClick
        Try
            lstJobNames.Items.RemoveAt(lstJobNames.SelectedIndex)
            ' Marks the list as differing from the file, so the next Search rewrites the file
            ' before running it.
            MasterJobEdited = True
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Runs on every focus gain of the page, so the list and selected job are cleared each time the
    ''' page is focused.
    ''' </summary>
    Private Sub NavPageMasterJob_GotFocus(sender As Object, e As EventArgs) Handles NavPageMasterJob.GotFocus
        ResetFormMasterJob()
    End Sub

    ''' <summary>
    ''' Common search entry point, used by the Search button and by both Finished Report prompts
    ''' that ask to refresh or search.
    ''' </summary>
    Public Sub VDMInitiateSearch()
        ResetViewErrorsNBI()

        DataSearchedBindSummary = False
        GetApplicationCount()

        RefreshVDMView()

    End Sub


    ''' <summary>
    ''' SetAndCreateStatement runs on every page before the branch. The Auto Scheduler page searches
    ''' without counting usage. The Master Job page runs or saves the master job. Any other page
    ''' counts a view search and clears RunInfo.Type first.
    ''' </summary>
    Private Sub BtnSearch_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnSearch.ItemClick
        btnApplyFilterGroup.Focus()

        SetAndCreateStatement()

        If NavigationFrameMain.SelectedPage Is NavPageAutoScheduler Then

            VDMInitiateSearch()

        ElseIf NavigationFrameMain.SelectedPage Is NavPageMasterJob Then

            ' Running a master job is refused while either designer window is open.
            If FinishedReporting.Visible Or Visualize.Visible Then
                XtraMessageBox.Show("Please close Finished Reports/Visualize designer.")
                Exit Sub
            End If

            ' Four cases follow. A known path with an unedited list runs the file as is. An edited
            ' list with a known path overwrites the file and then runs it. An edited list with no
            ' path asks for a save location. An unedited list with no path only shows a message.
            If SelectedMasterJob <> "" And MasterJobEdited = False Then

                ' This branch reads the job paths from disk, not from lstJobNames.
                Dim lines() As String = File.ReadAllLines(SelectedMasterJob)

                For Each line As String In lines
                    Dim s As New SchedulerJob
                    ' Removing the marker leaves the job file path. Replace is case-sensitive, so
                    ' only the exact "!!MasterJobs!!" spelling is stripped.
                    s.Open(line.Replace("!!MasterJobs!!", ""))

                    If s.SendMasterEmail Then
                        ' The raw line, marker included, is passed as the first argument. One
                        ' master email entry is registered per job line whose job asks for it.
                        RunInfo.AddMasterEmail(line, s.Email, s.EmailTo, s.EmailCC, s.MailSubject, s.MailBody, s.AnalysisBridgitSettings, s.AIAnalysis)
                    End If

                    ' Only enabled executions of enabled views are queued. For example, take a job
                    ' with view A holding two enabled executions and one disabled, and a disabled
                    ' view B. A second job has one view with one enabled execution. That gives
                    ' three queue entries, in file order.
                    For Each sv As SchedulerView In s.Views
                        If sv.Enabled Then
                            For Each exe As SchedulerExecution In sv.Executions
                                If exe.Enabled Then
                                    Dim j As New ASQueueJob
                                    j.Job = exe
                                    ' Tags the queued execution with the job file path it came
                                    ' from.
                                    j.Job.SSJobName = line.Replace("!!MasterJobs!!", "")
                                    RunInfo.SchedulerQueue.Jobs.Add(j)
                                End If
                            Next
                        End If
                    Next

                Next

                ' Counted once per master job run, however many jobs or executions were queued.
                Usage.MasterJobsRan += 1

                RunInfo.MasterJob = True


                ' The status caption is copied into RunInfo before processing starts.
                RunInfo.CalendarStatus = LblASInfo.Caption

                ' The queue must be filled and RunInfo.MasterJob set before this call, because
                ' processing is started with the queue as built above.
                ProcASJob(False)

            Else

                If MasterJobEdited Then

                    If SelectedMasterJob <> "" Then

                        ' Each item is prefixed with the marker, with a line break between items
                        ' and none after the last. WriteLine then adds the final break. Items
                        ' "C:\J\a" and "C:\J\b" become two lines, "!!MasterJobs!!C:\J\a" and
                        ' "!!MasterJobs!!C:\J\b". An empty list writes a file holding only a line
                        ' break.
                        Dim s As String = ""

                        For lstCount = 0 To lstJobNames.Items.Count - 1
                            If lstCount = lstJobNames.Items.Count - 1 Then
                                s &= "!!" & "MasterJobs!!" & lstJobNames.Items(lstCount).ToString
                            Else
                                s &= "!!" & "MasterJobs!!" & lstJobNames.Items(lstCount).ToString & vbNewLine
                            End If

                        Next

                        Try
                            ' Passing False overwrites the existing master job file instead of
                            ' appending to it.
                            Dim objWriter As New System.IO.StreamWriter(SelectedMasterJob, False)

                            objWriter.WriteLine(s)
                            objWriter.Close()
                            ' The button is re-enabled and the edited flag is cleared only after
                            ' the write succeeds. If the write throws, MasterJobEdited stays True.
                            btnSearch.Enabled = True
                            MasterJobEdited = False

                            ' The file just written is read back, so the queue follows the saved
                            ' order exactly as in the unedited branch.
                            Dim lines() As String = File.ReadAllLines(SelectedMasterJob)

                            For Each line As String In lines
                                Dim s1 As New SchedulerJob
                                s1.Open(line.Replace("!!MasterJobs!!", ""))

                                If s1.SendMasterEmail Then
                                    RunInfo.AddMasterEmail(line, s1.Email, s1.EmailTo, s1.EmailCC, s1.MailSubject, s1.MailBody, s1.AnalysisBridgitSettings, s1.AIAnalysis)
                                End If

                                For Each sv As SchedulerView In s1.Views
                                    If sv.Enabled Then
                                        For Each exe As SchedulerExecution In sv.Executions
                                            If exe.Enabled Then

                                                Dim j As New ASQueueJob
                                                j.Job = exe
                                                j.Job.SSJobName = line.Replace("!!MasterJobs!!", "")
                                                RunInfo.SchedulerQueue.Jobs.Add(j)

                                            End If

                                        Next
                                    End If
                                Next

                            Next

                            Usage.MasterJobsRan += 1

                            RunInfo.MasterJob = True

                            RunInfo.CalendarStatus = LblASInfo.Caption

                            ProcASJob(False)

                        Catch ex As Exception
                            ' This covers failures in both the write and the queueing. Queue
                            ' entries added before the failure remain in RunInfo.SchedulerQueue.
                            WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating Master Job. " & ex.Message, False, "", "Error", 3144, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                            XtraMessageBox.Show("Error creating Master Job", "Error")

                        End Try

                    Else
                        ' No path is known yet, so the user chooses where to save. FileName is
                        ' preset from SelectedMasterJob, which is empty at this point.
                        sfdMasterJob.Filter = GlobalVars.ApplicationName & "Master Jobs (*.vdmmj)|*.vdmmj"
                        sfdMasterJob.InitialDirectory = GlobalVars.VDMSettings.AutoSchedulerDirectory
                        sfdMasterJob.FileName = SelectedMasterJob
                        Dim result2 As DialogResult = sfdMasterJob.ShowDialog
                        ' SelectedMasterJob takes the dialog's file name whether or not the dialog
                        ' was cancelled.
                        SelectedMasterJob = sfdMasterJob.FileName

                        ' Any result other than Cancel continues.
                        If Not result2 = DialogResult.Cancel Then

                            If SelectedMasterJob <> "" Then

                                Dim s As String = ""

                                For lstCount = 0 To lstJobNames.Items.Count - 1
                                    If lstCount = lstJobNames.Items.Count - 1 Then
                                        s &= "!!" & "MasterJobs!!" & lstJobNames.Items(lstCount).ToString
                                    Else
                                        s &= "!!" & "MasterJobs!!" & lstJobNames.Items(lstCount).ToString & vbNewLine
                                    End If

                                Next

                                Try
                                    ' The single-argument StreamWriter overwrites an existing
                                    ' file. In this branch MasterJobEdited is not cleared, so a
                                    ' second Search with the same list takes the overwrite branch
                                    ' above.
                                    Dim objWriter As New System.IO.StreamWriter(sfdMasterJob.FileName)

                                    objWriter.WriteLine(s)
                                    objWriter.Close()

                                    Dim lines() As String = File.ReadAllLines(SelectedMasterJob)

                                    For Each line As String In lines
                                        Dim s1 As New SchedulerJob
                                        s1.Open(line.Replace("!!MasterJobs!!", ""))

                                        If s1.SendMasterEmail Then
                                            RunInfo.AddMasterEmail(line, s1.Email, s1.EmailTo, s1.EmailCC, s1.MailSubject, s1.MailBody, s1.AnalysisBridgitSettings, s1.AIAnalysis)
                                        End If

                                        For Each sv As SchedulerView In s1.Views
                                            If sv.Enabled Then
                                                For Each exe As SchedulerExecution In sv.Executions
                                                    If exe.Enabled Then
                                                        Dim j As New ASQueueJob
                                                        j.Job = exe
                                                        j.Job.SSJobName = line.Replace("!!MasterJobs!!", "")
                                                        RunInfo.SchedulerQueue.Jobs.Add(j)
                                                    End If
                                                Next
                                            End If
                                        Next

                                    Next

                                    Usage.MasterJobsRan += 1

                                    RunInfo.MasterJob = True

                                    RunInfo.CalendarStatus = LblASInfo.Caption

                                    ProcASJob(False)

                                Catch ex As Exception
                                    ' Logged with code 3145, separate from 3144 in the overwrite
                                    ' branch.
                                    WriteLog(ProcessID, GlobalVars.RunInfo.View.ViewName, "Error creating Master Job. " & ex.Message, False, "", "Error", 3145, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                                    XtraMessageBox.Show("Error creating Master Job", "Error")
                                End Try
                            Else
                                XtraMessageBox.Show("Please complete all required fields.", "Missing Information")
                                Exit Sub
                            End If
                        End If
                    End If
                Else
                    ' Reached when no job is loaded and nothing has been edited.
                    XtraMessageBox.Show("Please select a Master Job for processing.", "Master Job Missing")
                    Exit Sub

                End If
            End If
        Else
            ' Every page other than Auto Scheduler and Master Job runs a normal view search and
            ' counts it.
            Usage.ViewsSearched += 1
            RunInfo.Type = ""
            VDMInitiateSearch()
        End If
    End Sub

    ''' <summary>
    ''' Remove works by value and drops the first equal item. If the same path appears twice, the
    ''' earlier copy goes even when the later one is selected. The edited flag is set whenever
    ''' Remove does not throw.
    ''' </summary>
    Private Sub BtnRemoveMasterJob_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRemoveMasterJob.ItemClick
        Try
            lstJobNames.Items.Remove(lstJobNames.SelectedItem)
            MasterJobEdited = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The drag payload is the source index as text, as set in LstJobNames_MouseMove. Text that is
    ''' not an integer ends the drop. Dropping below the last item gives NoMatches, so nothing
    ''' moves.
    ''' </summary>
    Private Sub LstJobNames_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragDrop
        If (e.Data.GetDataPresent(DataFormats.Text)) Then
            Dim draggedIdx As Integer
            If Not Integer.TryParse(CStr(e.Data.GetData(DataFormats.Text)), draggedIdx) Then Exit Sub
            Dim index As Integer = lstJobNames.IndexFromPoint(lstJobNames.PointToClient(New System.Drawing.Point(e.X, e.Y)))
            If index <> System.Windows.Forms.ListBox.NoMatches Then
                Dim item As Object = lstJobNames.Items(draggedIdx)

                ' Removing first and then inserting at the target index puts the item where the
                ' target was. Dragging "a" onto "c" in [a,b,c,d] gives [b,c,a,d], and dragging "c"
                ' onto "a" gives [c,a,b,d].
                lstJobNames.Items.Remove(item)
                lstJobNames.Items.Insert(index, item)
                MasterJobEdited = True

                ' Re-selects the moved item at its new position.
                lstJobNames.SetSelected(index, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepting every effect on entry lets DragOver and DragDrop receive the drag.
    ''' </summary>
    Private Sub LstJobNames_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragEnter
        Try
            e.Effect = DragDropEffects.All
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Text drags are shown as a Move, and the item under the cursor is highlighted as the drop
    ''' target. Exceptions are swallowed so a drag over the list cannot fail.
    ''' </summary>
    Private Sub LstJobNames_DragOver(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles lstJobNames.DragOver
        Try
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                e.Effect = DragDropEffects.Move
                Dim draggedIdx As Integer = CInt(e.Data.GetData(DataFormats.Text))

                Dim index As Integer = lstJobNames.IndexFromPoint(lstJobNames.PointToClient(New System.Drawing.Point(e.X, e.Y)))
                If index <> System.Windows.Forms.ListBox.NoMatches Then
                    lstJobNames.SetSelected(index, True)
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The press position is stored for MouseMove, which uses it both to detect movement and to
    ''' find the dragged item.
    ''' </summary>
    Private Sub LstJobNames_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstJobNames.MouseDown

        MouseDownPos = e.Location
        Dim index As Integer = lstJobNames.IndexFromPoint(e.Location)

        If index <> System.Windows.Forms.ListBox.NoMatches Then
            lstJobNames.SelectedIndex = index
            ' These two fields are set only when an item was hit. A press on empty space leaves
            ' their previous values in place.
            ReportFieldClicked = CStr(lstJobNames.SelectedItem)
            ReportListReorder = True
        End If

    End Sub

    Private Sub LstJobNames_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles lstJobNames.MouseMove

        ' A drag needs the left button and a non-empty ReportFieldClicked.
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso ReportFieldClicked <> "" Then
            Dim distanceX As Integer = e.X - MouseDownPos.X
            Dim distanceY As Integer = e.Y - MouseDownPos.Y
            ' A movement of one pixel on either axis is enough to start the drag.
            If Math.Abs(distanceX) >= 1 OrElse Math.Abs(distanceY) >= 1 Then
                ' The index comes from the press position, not the current one. A press on empty
                ' space therefore never starts a drag, even when ReportFieldClicked is stale.
                Dim index As Integer = lstJobNames.IndexFromPoint(MouseDownPos)

                If index <> System.Windows.Forms.ListBox.NoMatches Then
                    ' DoDragDrop blocks until the drop finishes or is cancelled. The index string
                    ' is what LstJobNames_DragDrop parses.
                    lstJobNames.DoDragDrop(index.ToString, DragDropEffects.Move)
                End If

            End If
        End If
    End Sub

    Private Sub NavFrameAS_SelectedPageChanged(sender As Object, e As SelectedPageChangedEventArgs) Handles NavFrameAS.SelectedPageChanged

    End Sub

    ''' <summary>
    ''' Every opening of the designer through this method adds one to the usage count.
    ''' </summary>
    Private Sub ShowFinishedReports()
        FinishedReporting.Show()
        Usage.FinishedReportsDesigner += 1
    End Sub

    ''' <summary>
    ''' Builds a blank report bound to a copy of the filtered binding table. Renaming the copy to
    ''' "Details" leaves the shared table unchanged. That name must match xr.DataMember set below,
    ''' inside a DataSet named "VDMData".
    ''' </summary>
    Private Sub NewFinishedReport()
        Dim runView As ViewInfo = RunInfo.ReturnView()

        Dim xr As New XtraReport
        Dim dt As DataTable = GlobalVars.AppConnections.BindingTableFiltered.Copy
        dt.TableName = "Details"

        Dim ds As New DataSet
        ds.DataSetName = "VDMData"
        ds.Tables.Add(dt)
        FinishedReporting.UpdateReportDatasources(ds, runView.FinishedReportDatatable, xr, runView)

        ' The report is named after the view file. An unsaved view, where CQVFileName is empty,
        ' falls back to "Report".
        xr.DisplayName = Path.GetFileNameWithoutExtension(CQVFileName)
        If CQVFileName = "" Then
            xr.DisplayName = "Report"
        End If

        xr.DataMember = "Details"

        FinishedReporting.ReportDesigner1.OpenReport(xr)

    End Sub

    ''' <summary>
    ''' Chooses what the designer opens with, based on two questions: whether the current data has
    ''' rows, and whether the view holds a saved report. With data, a saved report is loaded, or
    ''' else the view must be saved before the designer opens. Without data but with a saved report,
    ''' the report opens from the binding, summary or dsVoV data, or the user is asked to refresh.
    ''' With neither, the view is saved or a search is offered.
    ''' </summary>
    Private Sub OpenFinishedReport()
        Dim runView As ViewInfo = RunInfo.ReturnView()
        Dim hasFinishedData As Boolean = False

        ' In multi-query mode, data counts as present when any table in MultiQueryDS has a row.
        ' Otherwise only BindingTableFiltered is checked.
        If RunInfo.MultiQuery Then
            For Each dt As System.Data.DataTable In RunInfo.MultiQueryDS.Tables
                If dt.Rows.Count > 0 Then
                    hasFinishedData = True
                    Exit For
                End If
            Next
        Else
            If AppConnections.BindingTableFiltered.Rows.Count > 0 Then
                hasFinishedData = True
            End If
        End If


        If hasFinishedData Then

            If runView.FinishedReport.Count > 0 Then

                ' Rebuilds the saved report, attaches current data to it, and then opens it in the
                ' designer.
                Dim xr As XtraReport = RunInfo.ReadFR(runView.FinishedReport)
                FinishedReporting.RefreshData(runView, xr)
                FinishedReporting.ReportDesigner1.OpenReport(xr)

                ShowFinishedReports()
            Else

                'Save View first if it has not been saved yet.
                If CQVFileName <> "" Then
                    ShowFinishedReports()
                Else
                    ' Cancelling sets SaveFileDialogCanceled and returns without showing the
                    ' designer.
                    SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = ".vdm"
                    LastCQVFileName = CQVFileName
                    SaveFileDialog1.FileName = CQVFileName
                    Dim result As DialogResult = SaveFileDialog1.ShowDialog
                    CQVFileName = SaveFileDialog1.FileName
                    If result = DialogResult.Cancel Then
                        SaveFileDialogCanceled = True
                        Exit Sub
                    Else

                        ' The chosen extension picks the saver: ".vdm" goes to SaveCustomQuery and
                        ' ".vdmv" to SaveVoVQuery.
                        If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                            Call CustomView.SaveCustomQuery(RunInfo.View, False)
                        ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                            Call CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                        End If

                        ' After a save, pending changes are cleared and the title is refreshed.
                        ' The view is stamped with AppVersion and named after its file if it had
                        ' no name.
                        ViewChangesMade = False
                        Text = GetFormText(GlobalVars.CQVFileName)
                        Usage.ViewsSaved += 1
                        runView.Version = New Version(AppVersion.ToString)
                        If runView.ViewName = "" Then
                            runView.ViewName = CQVFileName
                        End If
                        ShowFinishedReports()
                    End If
                End If

            End If

        ElseIf runView.FinishedReport.Count > 0 Then
            'No binding table but FinishedReport present. Use saved FinishedReport
            If AppConnections.BindingTableFiltered.Rows.Count > 0 Or dtSummaryFiltered.Rows.Count > 0 Then


                Dim xr As XtraReport = RunInfo.ReadFR(runView.FinishedReport)

                FinishedReporting.RefreshData(runView, xr)
                FinishedReporting.ReportDesigner1.OpenReport(xr)

                ShowFinishedReports()

            ElseIf dsVoV.Tables.Count > 0 Then
                Dim xr As XtraReport = RunInfo.ReadFR(runView.FinishedReport)
                FinishedReporting.RefreshData(runView, xr)
                FinishedReporting.ReportDesigner1.OpenReport(xr)
                ShowFinishedReports()

            Else
                ' No data of any kind is present, so the user chooses between refreshing by search
                ' and opening the saved report empty.
                Dim myMessageBox As New VDMYesNoMessageBox
                myMessageBox.LabelControl1.Text = "Would you like to refresh your data?  With no data present you will not be able to add additional fields.  " & vbNewLine & vbNewLine &
                    "Continuing without data may result in lost bindings on Finished Report controls and may require rebinding of controls when data is present.  It is recommended, no changes are made or saved when data is not present."
                myMessageBox.YesNoType = "Refresh Data"
                myMessageBox.ShowDialog()

                If myMessageBox.Response = "Yes" Then
                    FinishedReporting.UpdateData = True
                    VDMInitiateSearch()
                Else
                    ' Declining opens the report only when the setting allows it. Otherwise
                    ' nothing opens.
                    If VDMSettings.AllowFinishedReportingNoData Then
                        Dim xr As XtraReport = RunInfo.ReadFR(runView.FinishedReport)

                        FinishedReporting.RefreshData(runView, xr)
                        FinishedReporting.ReportDesigner1.OpenReport(xr)

                        ShowFinishedReports()
                    End If


                End If
                ' Set whichever answer was given.
                runView.DisplayFR = True
            End If


        Else
            If AppConnections.BindingTableFiltered.Rows.Count > 0 Or dtSummaryFiltered.Rows.Count > 0 Then


                ' A view that already has a file name skips straight to showing the designer.
                If CQVFileName <> "" Then
                Else
                    SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = ".vdm"
                    LastCQVFileName = CQVFileName
                    SaveFileDialog1.FileName = CQVFileName
                    Dim result As DialogResult = SaveFileDialog1.ShowDialog
                    CQVFileName = SaveFileDialog1.FileName
                    ' Unlike the branch above, cancelling here still reaches ShowFinishedReports
                    ' below.
                    If result = DialogResult.Cancel Then
                        SaveFileDialogCanceled = True
                    Else

                        If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                            Call CustomView.SaveCustomQuery(RunInfo.View, False)
                        ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                            Call CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                        End If

                        ViewChangesMade = False
                        Text = GetFormText(GlobalVars.CQVFileName)
                        Usage.ViewsSaved += 1
                        runView.Version = New Version(AppVersion.ToString)
                        If runView.ViewName = "" Then
                            runView.ViewName = CQVFileName
                        End If
                    End If
                End If

                ShowFinishedReports()

            ElseIf dsVoV.Tables.Count > 0 Then

                If CQVFileName <> "" Then
                Else
                    SaveFileDialog1.Filter = ApplicationName & "Queries (*.vdm; *.vdmv)|*.vdm; *.vdmv"
                    SaveFileDialog1.InitialDirectory = VDMSettings.DefaultViewDirectory
                    SaveFileDialog1.DefaultExt = ".vdm"
                    LastCQVFileName = CQVFileName
                    SaveFileDialog1.FileName = CQVFileName
                    Dim result As DialogResult = SaveFileDialog1.ShowDialog
                    CQVFileName = SaveFileDialog1.FileName
                    If result = DialogResult.Cancel Then
                        SaveFileDialogCanceled = True
                    Else

                        If Path.GetExtension(CQVFileName).ToUpper = ".VDM" Then
                            Call CustomView.SaveCustomQuery(RunInfo.View, False)
                        ElseIf Path.GetExtension(CQVFileName).ToUpper = ".VDMV" Then
                            Call CustomView.SaveVoVQuery(RunInfo.ReturnView, False, False)
                        End If

                        ViewChangesMade = False
                        Text = GetFormText(GlobalVars.CQVFileName)
                        Usage.ViewsSaved += 1
                        runView.Version = New Version(AppVersion.ToString)
                        If runView.ViewName = "" Then
                            runView.ViewName = CQVFileName
                        End If
                    End If
                End If

                ShowFinishedReports()

            Else
                ' With no report and no data, the only offer is to search the view first.
                Dim myMessageBox As New VDMYesNoMessageBox
                myMessageBox.LabelControl1.Text = "This View does not have a Finished Report.  Finished Reporting requires data to be present for the initial setup.  The View will search now.  Would you like to continue?"
                myMessageBox.YesNoType = "Search View"
                myMessageBox.ShowDialog()

                If myMessageBox.Response = "Yes" Then
                    FinishedReporting.UpdateData = True
                    VDMInitiateSearch()
                End If

                ' Navigation returns to the View item whether or not the search was accepted.
                NavBarMain.SelectedItem = NavBarItemView
            End If

        End If

    End Sub

    Private Sub BtnFinishedReporting_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFinishedReporting.ItemClick

        ' An already open designer is brought forward instead of being set up again, which would
        ' replace its report.
        If FinishedReporting.Visible Then
            FinishedReporting.BringToFront()

        Else
            OpenFinishedReport()
        End If


    End Sub
End Class
