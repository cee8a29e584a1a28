' Restores saved DevExpress grid and pivot layouts from streams held on a ViewInfo and builds the
' form's detail and summary grids around them. The detail path restores GridView1 and drops the
' columns listed in flLevelColNames. It then syncs the group-footer check box and, on a first
' load, registers the report's alternate views and switches MainView to the one named in the grid
' combo. The summary path does the same for GridView2 and resets the summary grid when no layout
' was stored. Separate routines set type icons on grid columns by their position in a DataTable,
' so they only take effect once the grid's columns exist.
Option Compare Text

Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Grid

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' Loads the detail layout from Report.DVGDetails only when that stream has capacity and Mem is
    ''' set; otherwise it just rebuilds the current main view's columns. A Nothing DVGDetails skips
    ''' everything, including the multi-select setup at the end.
    ''' </summary>
    Public Sub ApplyDetailMemStream(ByVal Report As ViewInfo)

        If Report.DVGDetails Is Nothing Then
        Else
            If Report.DVGDetails.Capacity > 0 And Mem Then
                ' Restoring reads from the current position, so rewinding lets the same stream be
                ' applied again after an earlier read or write left it at the end.
                Report.DVGDetails.Position = 0
                GridView1.RestoreLayoutFromStream(Report.DVGDetails, OptionsLayoutBase.FullLayout)
                DvgReportResultsColumnView = GridView1

                ' A layout stored without columns would leave the grid empty, so columns are
                ' regenerated from the bound data.
                If DvgReportResultsColumnView.Columns.Count = 0 Then
                    GridView1.PopulateColumns()
                End If
                ' First clear all existing groups
                Dim lCount As Integer = flLevelColNames.Count - 1
                ' lCount is fixed before the loop and each pass removes element 0, so the loop
                ' walks the whole list from the front and leaves flLevelColNames empty; with an
                ' empty list lCount is -1 and the body never runs.
                For i As Integer = 0 To lCount
                    DvgReportResultsColumnView.Columns.RemoveAt(flLevelColNames(0))
                    flLevelColNames.RemoveAt(0)
                Next

                ' Keeps the check box in step with the restored footer mode; any mode other than
                ' VisibleAlways unticks it.
                If GridView1.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways Then
                    chkEnableGroupFooterDetails.Checked = True
                Else : chkEnableGroupFooterDetails.Checked = False
                End If

                ' Alternate views are registered only while the grid has no views, so a repeat
                ' call with views already present neither reloads them nor changes MainView here.
                If dvgReportResults.ViewCollection.Count = 0 Then
                    Dim ind As Integer = dvgReportResults.ViewCollection.Add(GridView1)

                    For j As Integer = 0 To Report.AlternateDetails.Count - 1
                        Dim objGV As New GridView()

                        Report.AlternateDetails(j).MemStream.Position = 0
                        objGV.RestoreLayoutFromStream(Report.AlternateDetails(j).MemStream, OptionsLayoutBase.FullLayout)
                        ' The alternate entry takes the name stored in its layout, so later name
                        ' lookups against the grid's views can find it.
                        Report.AlternateDetails(j).Name = objGV.Name

                        Dim exists As Boolean = False

                        'Rebuild table if Alternate Views are out of date
                        For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                            ' Under Option Compare Text this comparison ignores case, so an
                            ' alternate named "Grid A" counts as a duplicate of an existing "grid
                            ' a" and is not added.
                            If dvgReportResults.ViewCollection(i).Name = objGV.Name Then
                                exists = True
                                Exit For
                            End If
                        Next

                        If Not exists Then
                            Dim ind1 As Integer = dvgReportResults.ViewCollection.Add(objGV)
                        End If

                    Next

                    ' Chooses the view whose name equals the combo's current value; with no match
                    ' MainView stays as it was.
                    If BarEditItemCmbGrid.EditValue IsNot Nothing Then

                        For i As Integer = 0 To dvgReportResults.ViewCollection.Count - 1
                            If dvgReportResults.ViewCollection(i).Name = CStr(BarEditItemCmbGrid.EditValue.ToString) Then
                                dvgReportResults.MainView = dvgReportResults.ViewCollection(i)
                                Exit For
                            End If
                        Next
                    End If

                End If

            Else
                ' With no stored layout, or with Mem False, columns are rebuilt from the bound
                ' data only.
                dvgReportResults.MainView.PopulateColumns()
            End If

            ' Any exception while setting multi-select is discarded, so a failure here does not
            ' reach the caller.
            Try
                DvgReportResultsColumnView.OptionsSelection.MultiSelect = True
                GridView1.OptionsSelection.MultiSelect = True
                GridView1.OptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Sets a type icon on each column of the detail main view from the DataType of the table
    ''' column at the same index, so grid columns must be in table order. Indexes past the grid's
    ''' column count are skipped, and types without a case keep their current icon. Example: a table
    ''' of (String, Decimal, DateTime) against a two-column grid gives icons 1 and 26 and leaves the
    ''' third column untouched.
    ''' </summary>
    Public Sub ApplyDetailDataTypeImages(ByVal Table As System.Data.DataTable)
        Dim DVG As GridView
        Try

            If Table IsNot Nothing Then

                DVG = dvgReportResults.MainView
                ' ImageIndex = 2 Date
                ' ImageIndex = 1 Text
                ' ImageIndex = 26 Number
                For i As Integer = 0 To Table.Columns.Count - 1

                    If i <= DVG.Columns.Count - 1 Then
                        ' Decimal, Double and Single share icon 26, the whole-number types icon 3,
                        ' String and Char icon 1, DateTime 2, Boolean 7 and TimeSpan 6; every
                        ' matched column also gets its image right-aligned.
                        Select Case Table.Columns(i).DataType
                            Case GetType(Decimal)
                                DVG.Columns(i).ImageIndex = 26
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Short)
                                DVG.Columns(i).ImageIndex = 3
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Integer)
                                DVG.Columns(i).ImageIndex = 3
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Byte)
                                DVG.Columns(i).ImageIndex = 3
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Long)
                                DVG.Columns(i).ImageIndex = 3
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Double)
                                DVG.Columns(i).ImageIndex = 26
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Single)
                                DVG.Columns(i).ImageIndex = 26
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(String)
                                DVG.Columns(i).ImageIndex = 1
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Char)
                                DVG.Columns(i).ImageIndex = 1
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(DateTime)
                                DVG.Columns(i).ImageIndex = 2
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(DateTime)
                                DVG.Columns(i).ImageIndex = 2
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(Boolean)
                                DVG.Columns(i).ImageIndex = 7
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                            Case GetType(TimeSpan)
                                DVG.Columns(i).ImageIndex = 6
                                DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        End Select
                    End If
                Next
            End If
        Catch ex As Exception
            ' Failures are logged twice, to the stream log and through WriteErrorLog with code 801
            ' for the current user, view and selected connection.
            WriteErrorLogStream(ex.Message, "VDM: ApplyDetailDataTypeImages()", "")

            WriteErrorLog(CurrentUser, CurrentViewItem.View.ViewName, "ApplyDetailDataTypeImages()" & ControlChars.NewLine & ex.Message, False, _
                  "VDM: ApplyDetailDataTypeImages()", "", 801, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub
    ''' <summary>
    ''' Same positional icon mapping as the detail version, applied to the summary grid's main view,
    ''' except that Byte and TimeSpan have no case and keep their icon. Table is not checked for
    ''' Nothing here, so a Nothing table ends in the Catch and is logged with code 802.
    ''' </summary>
    Public Sub ApplySummaryDataTypeImages(ByVal Table As System.Data.DataTable)
        Dim DVG As GridView
        Try

            DVG = dvgSummary.MainView

            ' ImageIndex = 2 Date
            ' ImageIndex = 1 Text
            ' ImageIndex = 26 Number
            For i As Integer = 0 To Table.Columns.Count - 1

                If i <= DVG.Columns.Count - 1 Then
                    Select Case Table.Columns(i).DataType
                        Case GetType(Decimal)
                            DVG.Columns(i).ImageIndex = 26
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Short)
                            DVG.Columns(i).ImageIndex = 3
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Integer)
                            DVG.Columns(i).ImageIndex = 3
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Long)
                            DVG.Columns(i).ImageIndex = 3
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Double)
                            DVG.Columns(i).ImageIndex = 26
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Single)
                            DVG.Columns(i).ImageIndex = 26
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(String)
                            DVG.Columns(i).ImageIndex = 1
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Char)
                            DVG.Columns(i).ImageIndex = 1
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(DateTime)
                            DVG.Columns(i).ImageIndex = 2
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(DateTime)
                            DVG.Columns(i).ImageIndex = 2
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                        Case GetType(Boolean)
                            DVG.Columns(i).ImageIndex = 7
                            DVG.Columns(i).ImageAlignment = StringAlignment.Far
                    End Select
                End If
            Next

        Catch ex As Exception
            WriteErrorLogStream(ex.Message, "VDM: ApplySummaryDataTypeImages()", "")
            WriteErrorLog(CurrentUser, CurrentViewItem.View.ViewName, "ApplySummaryDataTypeImages()" & ControlChars.NewLine & ex.Message, False, _
                  "VDM: ApplySummaryDataTypeImages()", "", 802, ConnectionManager.ReturnConnection(ConnectionManager.SelectedConnection))
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing or zero-capacity PivotInfo leaves the pivot grid's current layout in place.
    ''' </summary>
    Public Sub ApplyPivotMemStream(ByVal Report As ViewInfo)
        If Report.PivotInfo Is Nothing Then
        ElseIf Report.PivotInfo.Capacity > 0 Then
            Report.PivotInfo.Position = 0
            ' The position is reset first so the full stored layout is read even if the stream was
            ' read before.
            pvtDetails.RestoreLayoutFromStream(Report.PivotInfo, OptionsLayoutBase.FullLayout)
        End If
    End Sub
    ''' <summary>
    ''' Summary counterpart of ApplyDetailMemStream, working on GridView2 and
    ''' Report.AlternateSummary, without the Mem flag or the combo-based MainView choice. When
    ''' DVGSummary exists but has zero capacity, the summary grid is reset instead.
    ''' </summary>
    Public Sub ApplySummaryMemStream(ByVal Report As ViewInfo)

        If Report.DVGSummary Is Nothing Then
        ElseIf Report.DVGSummary.Capacity > 0 Then
            Report.DVGSummary.Position = 0
            GridView2.RestoreLayoutFromStream(Report.DVGSummary, OptionsLayoutBase.FullLayout)
            DvgSummaryView = GridView2
            If DvgSummaryView.Columns.Count = 0 Then
                GridView2.PopulateColumns()
            End If

            If GridView2.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways Then
                btnEnableGroupFooterSummary.Checked = True
            Else : btnEnableGroupFooterSummary.Checked = False
            End If

            ' As on the detail side, alternates are added only on a first load and skipped when a
            ' view with the same name, compared without regard to case, is already present.
            If dvgSummary.ViewCollection.Count = 0 Then
                Dim ind As Integer = dvgSummary.ViewCollection.Add(GridView2)

                For j As Integer = 0 To Report.AlternateSummary.Count - 1
                    Dim objGV As New GridView()

                    Report.AlternateSummary(j).MemStream.Position = 0
                    objGV.RestoreLayoutFromStream(Report.AlternateSummary(j).MemStream, OptionsLayoutBase.FullLayout)
                    Report.AlternateSummary(j).Name = objGV.Name

                    Dim exists As Boolean = False

                    'Rebuild table if Alternate Views are out of date
                    For i As Integer = 0 To dvgSummary.ViewCollection.Count - 1
                        If dvgSummary.ViewCollection(i).Name = objGV.Name Then
                            exists = True
                            Exit For
                        End If
                    Next

                    If Not exists Then
                        Dim ind1 As Integer = dvgSummary.ViewCollection.Add(objGV)
                    End If

                Next
            End If
        Else 'clear out summary grid
            ' With no stored summary layout the grid is rebuilt from scratch: all views are
            ' dropped and a new GridView2 becomes the main view. Its filters, grouping, sorting
            ' and group summaries are cleared before columns are regenerated.
            dvgSummary.ViewCollection.Clear()
            GridView2 = New GridView
            GridView2.Name = "GridView2"
            dvgSummary.MainView = GridView2
            GridView2.ClearColumnsFilter()
            GridView2.ClearGrouping()
            GridView2.ClearSorting()
            GridView2.GroupSummary.Clear()
            dvgSummary.MainView.PopulateColumns()
        End If

    End Sub

    ''' <summary>
    ''' When UseMainMemStream is set, restores the summary layout from the current view item unless
    ''' CurrentViewItem.IsVoV is True, then points DvgTotalsView at the sum-detail grid's main view,
    ''' ignoring any error. Otherwise the summary grid only regenerates its columns.
    ''' </summary>
    Private Sub UpdateGridsWithGMS()

        If UseMainMemStream Then
            Try
                If Not CurrentViewItem.IsVoV Then
                    ApplySummaryMemStream(CurrentViewItem.View)
                End If
                ' Runs even when IsVoV skips the restore, so DvgTotalsView is refreshed on every
                ' call in this branch.
                DvgTotalsView = dvgSumDetail.MainView

            Catch ex As Exception

            End Try
            Exit Sub
        Else
            dvgSummary.MainView.PopulateColumns()
        End If
    End Sub
    ''' <summary>
    ''' Restores the VoV detail layout into whatever view is currently main or, with no stored
    ''' layout, sizes the detail columns from their text. Any exception, including one from a
    ''' missing VoV, is swallowed.
    ''' </summary>
    Private Sub UpdateDetailsWithGMS()
        Try
            If CurrentViewItem.VoV.DVGDetails.Capacity > 0 Then
                CurrentViewItem.VoV.DVGDetails.Position = 0
                dvgReportResults.MainView.RestoreLayoutFromStream(CurrentViewItem.VoV.DVGDetails, OptionsLayoutBase.FullLayout)
                ' Only ticks the box; any other footer mode leaves the check box as it was.
                If GridView1.OptionsView.GroupFooterShowMode = GroupFooterShowMode.VisibleAlways Then
                    chkEnableGroupFooterDetails.Checked = True
                End If

            Else
                If DvgReportResultsColumnView IsNot Nothing Then
                    For i As Integer = 0 To DvgReportResultsColumnView.Columns.Count - 1
                        ' Width is six units per character of the caption, scaled by cFactor,
                        ' falling back to FieldName when the caption is empty; for example, the
                        ' caption "Amount" gives 6 * 6 = 36 times cFactor.
                        If DvgReportResultsColumnView.Columns(i).Caption.ToString <> "" Then
                            DvgReportResultsColumnView.Columns(i).Width = DvgReportResultsColumnView.Columns(i).Caption.ToString.Length * 6 * cFactor
                        Else
                            DvgReportResultsColumnView.Columns(i).Width = DvgReportResultsColumnView.Columns(i).FieldName.ToString.Length * 6 * cFactor
                        End If

                    Next
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
