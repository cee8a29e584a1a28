' Reopens a saved insight pane from a history row. The row names the control type, the scheduled
' job file, the view, the execution and the pane, and LoadHistoricalExecutionReport finds the
' matching execution inside that job and rebinds the pane to it. Every control type follows the
' same path: get the job through the CachedJobs list, walk its views and executions for the names
' in the row, then stamp the pane with the schedule, view and execution. Only when usage is
' counted does it also rebuild the ViewInfo from the view's settings file and pass the execution's
' tables to that control's loader. Option Compare Text makes every string = and Select Case in the
' file case-insensitive, so a row holding "summary" still selects the Summary branch.
Option Compare Text

Imports DevExpress.XtraBars
Imports System.IO
Imports VDM.vdm.Classes

Namespace VDM
Partial Public Class Insights
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Columns read from curRow: 3 is the pane and control name, 4 the control type, 5 the schedule
    ''' (job file base name), 6 the execution job name and 8 the view file base name. When
    ''' incrementUsage is False the pane is still selected and stamped, but no usage counter moves
    ''' and no data is loaded, so the control must already hold its content. A type not handled
    ''' below only hides the ribbon items.
    ''' </summary>
    Private Sub LoadHistoricalExecutionReport(curRow As DataRow, Optional incrementUsage As Boolean = True)

        ' The extra ribbon page and both print preview items are hidden first. Only the
        ' DetailedTable branch turns the print preview button back on, and the static item stays
        ' hidden for every type.
        RibbonPage2.Visible = False
        PrintPreviewStaticItem1.Visibility = BarItemVisibility.Never
        BtnPrintPreview.Visibility = BarItemVisibility.Never

        ' Each of the six cases repeats the same job, view, execution and pane lookup. Only the
        ' usage counter, the ViewInfo member and the loader differ, so a change to the lookup has
        ' to be made in every branch.
        Select Case curRow(4)
            Case "DetailedTable"

                ' This new job is only kept when the file is not cached yet; otherwise it is
                ' replaced by the cached instance.
                Dim schJob As New SchedulerJob


                ' The file name is built by plain concatenation, so InsightsDirectory must already
                ' end in a path separator. With curRow(5) = "Sales", the job file is
                ' InsightsDirectory & "Sales.vdm22".
                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    ' On first use of this job file it is opened from disk and added to
                    ' CachedJobs, so the next IsJobCached check for the same path takes the branch
                    ' above.
                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                ' The button is shown before any view is matched, so it is visible even when no
                ' execution in the job matches the row.
                BtnPrintPreview.Visibility = BarItemVisibility.Always


                For Each view As SchedulerView In schJob.Views
                    ' View paths are compared by base name only. A view stored as
                    ' ...\Monthly.vdm22 matches a row whose column 8 is "monthly" or "Monthly".
                    ' The view loop has no Exit For, so every view with that base name is
                    ' processed.
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            ' Only the first execution whose JobName matches is used. The Exit For
                            ' after the pane loop stops the search even if no pane was bound.
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        ' The pane and its hosted control share the name from
                                        ' column 3. If no control by that name is found, the loop
                                        ' moves on to the next pane instead of stopping.
                                        Dim dvg As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If dvg IsNot Nothing Then
                                            SelectedControl = dvg
                                            ' These properties record which schedule, view and
                                            ' execution the pane shows; GetTableFromExecName reads
                                            ' them back from the pane below, so they must be set
                                            ' before that call.
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)
                                            dockpanel.ControlType = "DetailedTable"

                                            If incrementUsage = True Then
                                                ' The usage counter only moves together with a data
                                                ' load, so replays with incrementUsage False leave
                                                ' every counter unchanged.
                                                VDMLib.vGetUsage.InsightsDetail += 1

                                                ' The per-view settings live in a separate file
                                                ' named schedule-view. For example, schedule Sales
                                                ' and view Monthly give InsightsDirectory &
                                                ' "Sales-Monthly.vdm22".
                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                ' Position is set back to 0 before DVGDetails is
                                                ' handed to the loader, so loading starts from the
                                                ' beginning of that member.
                                                xvi.DVGDetails.Position = 0
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)
                                                ' The detailed table is loaded from the first table
                                                ' of the execution's DataSet; a DataSet with no
                                                ' tables makes Tables(0) throw.
                                                LoadDiagramFromDataTable(True, xvi.DVGDetails, execds.Tables(0))
                                            End If

                                            ' This leaves the pane loop after the first pane that
                                            ' was bound.
                                            Exit For
                                        End If

                                    End If

                                Next

                                ' This leaves the execution loop after the first name match,
                                ' whether or not a pane was bound.
                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View


            Case "Summary"

                ' The job lookup is the same as in the DetailedTable branch; the print preview
                ' button stays hidden here.
                Dim schJob As New SchedulerJob


                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                For Each view As SchedulerView In schJob.Views
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        Dim dvg As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If dvg IsNot Nothing Then
                                            SelectedControl = dvg
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)

                                            dockpanel.ControlType = "Summary"

                                            If incrementUsage = True Then
                                                VDMLib.vGetUsage.InsightsSummary += 1

                                                ' This is the same schedule-view settings file as in
                                                ' the detailed branch; the summary layout comes from
                                                ' its DVGSummary member.
                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                xvi.DVGSummary.Position = 0
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)
                                                ' Summary data is the second table of the
                                                ' execution's DataSet, so that DataSet must hold at
                                                ' least two tables.
                                                LoadDiagramFromDataTable(True, xvi.DVGSummary, execds.Tables(1))
                                            End If

                                            Exit For
                                        End If

                                    End If

                                Next

                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View

            Case "SpreadsheetPivot"

                ' Spreadsheet pivots use the same lookup; only the counter, the PivotInfo member
                ' and the pivot loader differ.
                Dim schJob As New SchedulerJob


                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                For Each view As SchedulerView In schJob.Views
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        Dim spr As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If spr IsNot Nothing Then
                                            SelectedControl = spr
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)

                                            dockpanel.ControlType = "SpreadsheetPivot"

                                            If incrementUsage = True Then
                                                VDMLib.vGetUsage.InsightsPivot += 1

                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                ' The pivot layout's Position is reset to 0 before
                                                ' loading, the same way the table branches reset
                                                ' theirs.
                                                xvi.PivotInfo.Position = 0
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)

                                                ' Pivots load from the first table, the same one the
                                                ' detailed table uses, with the layout taken from
                                                ' PivotInfo.
                                                LoadPivotFromDataTable(True, xvi.PivotInfo, execds.Tables(0))
                                            End If

                                            Exit For
                                        End If

                                    End If

                                Next

                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View

            Case "SpreadsheetChart"

                Dim schJob As New SchedulerJob


                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                For Each view As SchedulerView In schJob.Views
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        Dim spr As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If spr IsNot Nothing Then
                                            SelectedControl = spr
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)

                                            dockpanel.ControlType = "SpreadsheetChart"

                                            If incrementUsage = True Then
                                                VDMLib.vGetUsage.InsightsChart += 1

                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                ' The chart layout's Position is reset to 0 before
                                                ' it is passed to the chart loader.
                                                xvi.ChartInfo.Position = 0

                                                Dim tmpds As New DataSet
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)
                                                ' Copies are needed because a DataTable can belong
                                                ' to only one DataSet, so adding the originals to
                                                ' tmpds while they are still in execds would throw.
                                                ' The first two tables of the execution are taken,
                                                ' and the DataSet must hold at least two.
                                                Dim dtOnly As DataTable = execds.Tables(0).Copy
                                                Dim dtSortOnly As DataTable = execds.Tables(1).Copy

                                                ' Fixed names give the pair known names inside
                                                ' tmpds, whatever the source tables were called.
                                                dtOnly.TableName = "myTable1"
                                                dtSortOnly.TableName = "myTable2"

                                                tmpds.Tables.Add(dtOnly)
                                                tmpds.Tables.Add(dtSortOnly)


                                                ' The chart loader receives the two-table set rather
                                                ' than a single table.
                                                LoadChartFromDataTable(True, xvi.ChartInfo, tmpds)
                                            End If

                                            Exit For
                                        End If

                                    End If

                                Next

                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View

            Case "Visualization"

                Dim schJob As New SchedulerJob


                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                For Each view As SchedulerView In schJob.Views
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        Dim sched As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If sched IsNot Nothing Then
                                            SelectedControl = sched
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)

                                            dockpanel.ControlType = "Visualization"

                                            If incrementUsage = True Then
                                                VDMLib.vGetUsage.InsightsVisualization += 1

                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                xvi.ChartInfo.Position = 0
                                                ' The data is fetched through the pane properties
                                                ' stamped just above, so those assignments must stay
                                                ' ahead of this call.
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)

                                                Dim tmpds As New DataSet
                                                ' How tmpds is filled depends on whether the view is
                                                ' built from other views (IsVoV) and on its
                                                ' VoVOption. The non-VoV path, and any option other
                                                ' than Union, both pass the first two tables renamed
                                                ' as in the chart branch.
                                                If xvi.IsVoV Then
                                                    Select Case xvi.VoVOption
                                                        Case "Union"

                                                            ' With UnionAll set, at most the first table is
                                                            ' copied, and only when MergeColumns is False; when
                                                            ' MergeColumns is True, tmpds reaches the loader
                                                            ' with no tables at all. MergeColumns is read from
                                                            ' VDMLib.CurrentInsight, not from xvi.
                                                            If xvi.VoVSettings.UnionAll Then

                                                                If VDMLib.CurrentInsight.VoV.VoVSettings.MergeColumns = False Then
                                                                    tmpds.Tables.Add(execds.Tables(0).Copy)
                                                                End If
                                                            Else

                                                                ' Without UnionAll, every table of the execution is
                                                                ' copied under its own name, so the loader gets as
                                                                ' many tables as the execution returned.
                                                                For Each dt As DataTable In execds.Tables

                                                                    tmpds.Tables.Add(dt.Copy)

                                                                Next
                                                            End If

                                                        Case Else
                                                            'Last one if not union
                                                            Dim dtOnly As DataTable = execds.Tables(0).Copy
                                                            Dim dtSortOnly As DataTable = execds.Tables(1).Copy

                                                            dtOnly.TableName = "myTable1"
                                                            dtSortOnly.TableName = "myTable2"

                                                            tmpds.Tables.Add(dtOnly)
                                                            tmpds.Tables.Add(dtSortOnly)

                                                    End Select

                                                Else

                                                    Dim dtOnly As DataTable = execds.Tables(0).Copy
                                                    Dim dtSortOnly As DataTable = execds.Tables(1).Copy

                                                    dtOnly.TableName = "myTable1"
                                                    dtSortOnly.TableName = "myTable2"

                                                    tmpds.Tables.Add(dtOnly)
                                                    tmpds.Tables.Add(dtSortOnly)

                                                End If

                                                ' The visualization loader gets the whole ViewInfo
                                                ' as well as its Visualize settings and the
                                                ' assembled tables.
                                                LoadVisualizationFromDataTable(True, xvi.Visualize, tmpds, xvi)
                                            End If

                                            Exit For
                                        End If

                                    End If

                                Next

                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View

            Case "FinishedReport"

                Dim schJob As New SchedulerJob


                If IsJobCached(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22") Then
                    schJob = OpenJob(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")

                Else

                    schJob.Open(VDMLib.AppSettings.InsightsDirectory & curRow(5) & ".vdm22")
                    CachedJobs.Add(schJob)

                End If

                For Each view As SchedulerView In schJob.Views
                    If Path.GetFileNameWithoutExtension(view.View) = curRow(8) Then
                        For Each execution As SchedulerExecution In view.Executions
                            If execution.JobName = curRow(6) Then
                                For Each dockpanel As InsightsPane In dpmMain.SelectedPage.Panes
                                    If curRow(3) = dockpanel.Name Then
                                        Dim sched As Control = FindControlByName(DiagramContainer, curRow(3))
                                        If sched IsNot Nothing Then
                                            SelectedControl = sched
                                            dockpanel.Execution = curRow(6)
                                            dockpanel.Schedule = curRow(5)
                                            dockpanel.View = curRow(8)

                                            dockpanel.ControlType = "FinishedReport"

                                            If incrementUsage = True Then
                                                VDMLib.vGetUsage.InsightsFinishedReport += 1

                                                ' Unlike the other branches, no layout Position is
                                                ' reset before the report is built.
                                                Dim xvi As ViewInfo = CreateViewInfoObjects(VDMLib.AppSettings.InsightsDirectory & curRow(5) & "-" & curRow(8) & ".vdm22", False, True, Nothing)
                                                Dim execds As DataSet = GetTableFromExecName(dockpanel, dockpanel.Schedule, dockpanel.View, dockpanel.Execution)

                                                Dim tmpds As New DataSet
                                                ' The table selection rules match the Visualization
                                                ' branch, including the empty set for UnionAll with
                                                ' MergeColumns True and the two renamed tables
                                                ' otherwise.
                                                If xvi.IsVoV Then
                                                    Select Case xvi.VoVOption
                                                        Case "Union"

                                                            If xvi.VoVSettings.UnionAll Then

                                                                If VDMLib.CurrentInsight.VoV.VoVSettings.MergeColumns = False Then
                                                                    tmpds.Tables.Add(execds.Tables(0).Copy)
                                                                End If
                                                            Else

                                                                For Each dt As DataTable In execds.Tables

                                                                    tmpds.Tables.Add(dt.Copy)

                                                                Next
                                                            End If

                                                        Case Else
                                                            'Last one if not union
                                                            Dim dtOnly As DataTable = execds.Tables(0).Copy
                                                            Dim dtSortOnly As DataTable = execds.Tables(1).Copy

                                                            dtOnly.TableName = "myTable1"
                                                            dtSortOnly.TableName = "myTable2"

                                                            tmpds.Tables.Add(dtOnly)
                                                            tmpds.Tables.Add(dtSortOnly)

                                                    End Select

                                                Else

                                                    Dim dtOnly As DataTable = execds.Tables(0).Copy
                                                    Dim dtSortOnly As DataTable = execds.Tables(1).Copy

                                                    dtOnly.TableName = "myTable1"
                                                    dtSortOnly.TableName = "myTable2"

                                                    tmpds.Tables.Add(dtOnly)
                                                    tmpds.Tables.Add(dtSortOnly)

                                                End If


                                                ' The report builder is given the pane itself and
                                                ' the matched SchedulerExecution object, not only
                                                ' the tables and the FinishedReport settings.
                                                ReportDockPanel1(dockpanel, True, xvi.FinishedReport, tmpds, xvi, execution)
                                            End If

                                            Exit For
                                        End If

                                    End If

                                Next

                                Exit For
                            End If

                        Next 'Execution

                    End If

                Next 'View


        End Select

    End Sub


End Class

End Namespace
