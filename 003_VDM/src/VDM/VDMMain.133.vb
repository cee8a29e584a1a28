' Binds result tables to the summary and detail grids of the ribbon form and handles several of
' its ribbon, combo, scheduler and grid events. The three display routines follow the same
' pattern: check that the source has rows, clear VDM.IsDetailActivated, show a progress overlay,
' bind the grid, rebuild its columns, adjust them from either the VoV or the View settings, then
' apply data type images. The combo change handlers call these routines, so every selection change
' rebuilds the grid from scratch. Option Compare Text makes the string comparisons in the Select
' Case blocks and the "No" check case-insensitive.
Option Compare Text

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports System.IO

Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

#Region "VDMMain Variable Declarations"

    ''' <summary>
    ''' _selectedCell and _cellText are set only by the Definition column right-click, just before
    ''' the popup menu opens; _advancedFilteringEnabled records the answer to the advanced filtering
    ''' prompt.
    ''' </summary>
    Dim _selectedCell As Integer, _cellText As String, _advancedFilteringEnabled As Boolean
    ''' <summary>
    ''' Only read here, to format the multi-query status caption in both seconds and minutes.
    ''' </summary>
    Dim _queryElapsed As TimeSpan

#End Region

#Region "VDMMain Methods"

    Private Sub DisplaySummaryBindingTable()
        ' An empty filtered summary leaves the grid unchanged and shows no overlay.
        If VDM.BindingTableSummaryFiltered.Rows.Count > 0 Then
            ' Starts as Nothing so the Finally block still has a defined value to pass if
            ' ShowVDMProgress throws.
            Dim splashHandle As IOverlaySplashScreenHandle = Nothing
            VDM.IsDetailActivated = False

            ' The inner Try logs binding failures, while this outer Try guarantees the overlay is
            ' removed in every case.
            Try
                splashHandle = ShowVDMProgress()

                Try
                    ' If no item is selected, ToString throws, and the inner Catch logs it. Any
                    ' text matching neither Case leaves the grid as it was.
                    Select Case CmbTransposedSummary.SelectedItem.ToString
                        Case "Summary"
                            dvgSummary.DataSource = VDM.BindingTableSummaryFiltered
                            Dim summaryView As GridView = dvgSummary.MainView

                            ' Replaces the stored summary layout with an empty stream, so the
                            ' layout rebuilt below is the one kept.
                            VDM.CustomSettings.View.DVGSummary = New MemoryStream

                            'Refresh view in case view was loaded from database
                            summaryView.Columns.Clear()
                            ' Columns are cleared first so PopulateColumns builds them from the
                            ' new source's schema rather than adding to the old set.
                            summaryView.PopulateColumns()

                            ' IsVoV chooses which settings object drives the column adjustments.
                            If VDM.CustomSettings.IsVoV Then
                                AdjustColumnsGridView(VDM.CustomSettings.VoV)
                            Else
                                AdjustColumnsGridView(VDM.CustomSettings.View)
                            End If

                            ApplySummaryDataTypeImages(VDM.BindingTableSummaryFiltered)

                        ' The transposed source is taken from SelectedTable, although the guard
                        ' above only checks BindingTableSummaryFiltered.
                        Case "Summary Transposed"
                            Dim summaryView As GridView = dvgSummary.MainView

                            'Refresh view in case view was loaded from database
                            summaryView.Columns.Clear()

                            VDM.CustomSettings.View.DVGSummary = New MemoryStream

                            ' The grid is unbound before the transposed table is bound, and
                            ' RefreshData runs before PopulateColumns so columns come from the new
                            ' binding.
                            dvgSummary.DataSource = Nothing

                            'Rebind original datasource
                            dvgSummary.DataSource = VDM.SelectedTable.BindingTableSummaryTransposed

                            summaryView.RefreshData()
                            summaryView.PopulateColumns()

                            If VDM.CustomSettings.IsVoV Then
                                AdjustColumnsGridView(VDM.CustomSettings.VoV)
                            Else
                                AdjustColumnsGridView(VDM.CustomSettings.View)
                            End If

                            ApplySummaryDataTypeImages(VDM.SelectedTable.BindingTableSummaryTransposed)
                    End Select
                Catch ex As Exception
                    ' Summary binding failures are logged with code 11012; both detail routines
                    ' use 11011.
                    VDM.SendToLog(VDM.SelectedCompanyId, "", "An error occured while setting the DVGSummary datasource:  " & ex.Message, False, "", "VDMMain", 11012, VDM.SelectedTable.ReturnConnection(VDM.SelectedTable.SelectedConnection))
                End Try
            Finally
                DestroyVDMProgress(splashHandle)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Shows the multi-query result table whose name is chosen in CmbMultiQuery.
    ''' </summary>
    Private Sub DisplayCurrentMultiQueryResult()
        Dim hasData As Boolean = False

        ' Stops at the first table that has rows. A DataSet with no tables, or with only empty
        ' tables, shows nothing and no overlay.
        For Each tbl As DataTable In VDM.CustomSettings.MultiQueryDS.Tables
            If tbl.Rows.Count > 0 Then
                hasData = True
                Exit For
            End If
        Next

        If hasData Then

            Dim splashHandle As IOverlaySplashScreenHandle = Nothing
            VDM.IsDetailActivated = False

            Try
                splashHandle = ShowVDMProgress()

                Try
                    ' The table is looked up by name from the combo text. A name with no matching
                    ' table yields Nothing, so the Rows access in the caption below throws and is
                    ' logged.
                    dvgReportResults.DataSource = VDM.CustomSettings.MultiQueryDS.Tables.Item(CmbMultiQuery.Text.ToString)
                    Dim detailView As GridView = dvgReportResults.MainView

                    VDM.CustomSettings.View.DVGDetails = New MemoryStream

                    'Refresh view in case view was loaded from database
                    detailView.Columns.Clear()
                    detailView.PopulateColumns()

                    If VDM.CustomSettings.IsVoV Then
                        AdjustColumnsGridView(VDM.CustomSettings.VoV)
                    Else
                        AdjustColumnsGridView(VDM.CustomSettings.View)
                    End If

                    ApplyDetailDataTypeImages(VDM.CustomSettings.MultiQueryDS.Tables.Item(CmbMultiQuery.SelectedItem.ToString))

                    ' For example, a table "Orders" with 250 rows and a 90-second elapsed time
                    ' gives "Multiquery: Orders 250 (90.0 seconds - 1.5 minutes)".
                    tssRowCount.Caption = String.Format("Multiquery: {0} ", CmbMultiQuery.SelectedItem.ToString) & VDM.CustomSettings.MultiQueryDS.Tables.Item(CmbMultiQuery.Text.ToString).Rows.Count & " (" & _queryElapsed.TotalSeconds.ToString("0.0") & " seconds - " & _queryElapsed.TotalMinutes.ToString("0.0") & " minutes)"
                Catch ex As Exception
                    VDM.SendToLog(VDM.SelectedCompanyId, "", "An error occured while setting the DVGDetails datasource:  " & ex.Message, False, "", "VDMMain", 11011, VDM.SelectedTable.ReturnConnection(VDM.SelectedTable.SelectedConnection))
                End Try
            Finally
                DestroyVDMProgress(splashHandle)
            End Try
        End If
    End Sub
    Private Sub DisplayDetailBindingTable()
        ' Unlike the summary routine, this guard checks the filtered table of the selected table.
        If VDM.SelectedTable.BindingTableFiltered.Rows.Count > 0 Then
            Dim splashHandle As IOverlaySplashScreenHandle = Nothing
            VDM.IsDetailActivated = False

            Try
                splashHandle = ShowVDMProgress()
                ' PrepareDetailGrid runs outside the inner Try, so an exception from it is not
                ' logged here. It still removes the overlay through Finally and then propagates.
                PrepareDetailGrid()

                Try
                    ' "Detail" binds the filtered table and "Detail Transposed" binds its
                    ' transposed form. Both reset the stored detail layout and rebuild the columns
                    ' the same way.
                    Select Case CmbTransposedDetails.SelectedItem.ToString
                        Case "Detail"

                            dvgReportResults.DataSource = VDM.SelectedTable.BindingTableFiltered
                            Dim detailView As GridView = dvgReportResults.MainView

                            VDM.CustomSettings.View.DVGDetails = New MemoryStream

                            'Refresh view in case view was loaded from database
                            detailView.Columns.Clear()
                            detailView.PopulateColumns()

                            If VDM.CustomSettings.IsVoV Then
                                AdjustColumnsGridView(VDM.CustomSettings.VoV)
                            Else
                                AdjustColumnsGridView(VDM.CustomSettings.View)
                            End If

                            ApplyDetailDataTypeImages(VDM.SelectedTable.BindingTableFiltered)


                        Case "Detail Transposed"
                            dvgReportResults.DataSource = VDM.SelectedTable.BindingTableFilteredTransposed
                            Dim detailView As GridView = dvgReportResults.MainView

                            VDM.CustomSettings.View.DVGDetails = New MemoryStream

                            'Refresh view in case view was loaded from database
                            detailView.Columns.Clear()
                            detailView.PopulateColumns()

                            If VDM.CustomSettings.IsVoV Then
                                AdjustColumnsGridView(VDM.CustomSettings.VoV)
                            Else
                                AdjustColumnsGridView(VDM.CustomSettings.View)
                            End If

                            ApplyDetailDataTypeImages(VDM.SelectedTable.BindingTableFilteredTransposed)
                    End Select
                Catch ex As Exception
                    VDM.SendToLog(VDM.SelectedCompanyId, "", "An error occured while setting the DVGDetails datasource:  " & ex.Message, False, "", "VDMMain", 11011, VDM.SelectedTable.ReturnConnection(VDM.SelectedTable.SelectedConnection))
                End Try
            Finally
                DestroyVDMProgress(splashHandle)
            End Try
        End If

    End Sub
#End Region

#Region "VDMMain Events"

    Private Sub CmbTransposedDetails_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles CmbTransposedDetails.SelectedValueChanged
        DisplayDetailBindingTable()
    End Sub
    Private Sub CmbTransposedSummary_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles CmbTransposedSummary.SelectedValueChanged
        DisplaySummaryBindingTable()
    End Sub
    Private Sub ChkTransposeDetail_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeDetail.ItemClick
        SendOutlookEmail()
    End Sub
    Private Sub ChkTransposeSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeSummary.ItemClick
        SendOutlookEmail()
    End Sub
    Private Sub chkAdvFiltering_Click(sender As Object, e As System.EventArgs) Handles chkAdvFiltering.Click
        ' The prompt appears only when the box becomes checked. Any Response other than "No"
        ' enables advanced filtering.
        If chkAdvFiltering.Checked Then
            Dim objYesNo As New VDMYesNoMessageBox
            objYesNo.LabelControl1.Text = "Please note that enabling advanced filtering will redance performancein case of a large Detail DataTable. Are you sure you wish to proceed ?"
            objYesNo.YesNoType = "Advanced Filtering"

            objYesNo.ShowDialog()

            If objYesNo.Response = "No" Then
                _advancedFilteringEnabled = False
            Else
                _advancedFilteringEnabled = True
            End If
        End If
    End Sub
    Private Sub BtnEditMultiQuerySplitter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditMultiQuerySplitter.ItemClick
        Try
            ' The dialog is prefilled with the current splitter so the user edits the existing
            ' value.
            Dim objInputbox As New VDMInputBox With {.InputQuestion = "What is the new value ?", .InputType = "MultiQuery Splitter", .InputValue = VDM.CustomSettings.View.MultiQuerySplitter}

            objInputbox.ShowDialog()

            ' Only a non-empty value from a dialog that was not canceled replaces the setting. An
            ' empty entry keeps the old splitter.
            If objInputbox.InputValue <> "" AndAlso objInputbox.Canceled = False Then
                VDM.CustomSettings.View.MultiQuerySplitter = objInputbox.InputValue
            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Sub CmbMultiQuery_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles CmbMultiQuery.SelectedValueChanged
        DisplayCurrentMultiQueryResult()
    End Sub
    Private Sub BtnEditMultiQueryNameSplitter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditMultiQueryNameSplitter.ItemClick
        Try
            Dim objInputbox As New VDMInputBox With {.InputQuestion = "What is the new value ?", .InputType = "MultiQuery Name Splitter", .InputValue = VDM.CustomSettings.View.MultiQueryNameSplitter}

            objInputbox.ShowDialog()

            ' As with the multi-query splitter, an empty or canceled entry keeps the current name
            ' splitter.
            If objInputbox.InputValue <> "" AndAlso objInputbox.Canceled = False Then
                VDM.CustomSettings.View.MultiQueryNameSplitter = objInputbox.InputValue
            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Sub SkinPaletteRibbonGalleryBarItem1_GalleryItemClick(sender As Object, e As GalleryItemClickEventArgs) Handles SkinPaletteRibbonGalleryBarItem1.GalleryItemClick
        ' The clicked gallery item's caption becomes the theme name before PopulateGridControls
        ' reapplies it to the grids.
        VDM.GridThemeName = e.Item.Caption
        PopulateGridControls()
    End Sub
    Private Sub SchedulerDataStorage1_AppointmentDeleting(sender As System.Object, e As PersistentObjectCancelEventArgs) Handles SchedulerDataStorage1.AppointmentDeleting
        Try
            Dim ErrMessage As String, Appointment As Appointment, ErrType As String, ErrInt As Integer

            ' DirectCast throws if the deleted object is not an Appointment. That case falls to
            ' the Catch and is logged with code 8051.
            Appointment = DirectCast(e.Object, Appointment)
            ErrInt = VDM.SelectedCompanyId
            ErrType = ""

            ' The "recurring" word and the recurrence Id are filled in only for recurring
            ' appointments. Otherwise both placeholders are empty. GetTotalAppointments supplies
            ' the count shown in the message.
            ErrMessage = String.Format("Deleted {0} appointment {1}  {2}" & vbCrLf &
            "Current number of appointmens :  {3}",
            If(Appointment.IsRecurring, "recurring", String.Empty),
            If(Appointment.IsRecurring, "Id=" & Appointment.RecurrenceInfo.Id.ToString(), ""), Appointment.Subject, GetTotalAppointments())

            ' Successful deletions are logged as Info with code 8050 under the Scheduler source.
            VDM.SendToLog(ErrInt, ErrType, ErrMessage, False, "Info", "Scheduler", 8050, VDM.SelectedTable.ReturnConnection(VDM.SelectedTable.SelectedConnection))
        Catch ex As Exception
            VDM.SendToLog(VDM.SelectedCompanyId, "", "Error deleting appointment", False, "Info", "Scheduler", 8051, VDM.SelectedTable.ReturnConnection(VDM.SelectedTable.SelectedConnection))
        End Try
    End Sub
    Private Sub GridView7_RowCellClick(sender As Object, e As RowCellClickEventArgs) Handles GridView7.RowCellClick
        ' Only a right-click on the Definition column records the row handle and opens the popup
        ' menu. Other clicks change nothing.
        If e.Button = MouseButtons.Right Then
            If e.Column Is GridView7.Columns("Definition") Then
                _selectedCell = e.RowHandle
                _cellText = "My Definition"
                ' MousePosition is in screen coordinates, so the popup opens at the cursor.
                PMLogs.ShowPopup(MousePosition)
            End If
        End If
    End Sub

#End Region

End Class
End Namespace
