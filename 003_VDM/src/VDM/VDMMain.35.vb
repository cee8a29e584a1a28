' Builds the summary and chart data for the main ribbon form, saves grid, pivot and chart layouts
' into memory streams on the current view, and handles a few menu toggles. GetSummaryData starts a
' background thread on UpdateThreadStart. UpdateWindow rebuilds the summary tables and queues
' CreateSummaryThreadStart onto the form's thread. FinishSummary binds the summary grid, refreshes
' the chart and re-enables the search controls. State is shared through
' Globals.BindingTableSummary, Globals.vwcase.View and SummaryBindingTable. Option Compare Text
' makes the = and <> string tests in this file, such as view-name matches, case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports DevExpress.XtraNavBar
Namespace VDM
Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm

    ''' <summary>
    ''' UpdateWindow runs this delegate on the form's thread through BeginInvoke, after the summary
    ''' tables have been rebuilt.
    ''' </summary>
    Dim CreateSummaryThreadStart As Threading.ThreadStart

    ''' <summary>
    ''' In chart mode, this clears all series and binds the dataset. Otherwise it removes every
    ''' argument member, value member, data filter and (when AddFilterValue is set) summary function
    ''' whose text contains FilterValue, then binds. If binding throws, it takes the second word of
    ''' the error message as the offending name and calls itself again. It uses chart mode if that
    ''' name equals FilterValue; otherwise it retries with the new name.
    ''' </summary>
    Private Sub CreateSummaryData(ds As DataSet, FilterValue As String, AddFilterValue As Boolean, IsChart As Boolean)
        Try
            If IsChart Then
                'Can not insert a filter in multi series chart, however data returned by the custom query will be the filtered data
                ChartControl1.Series.Clear()
                ' Binding errors in chart mode are swallowed, which ends the recursion and leaves
                ' the chart with no series.
                Try
                    ChartControl1.DataSource = ds
                Catch ex As Exception

                End Try
            Else
                For i = 0 To ChartControl1.Series.Count - 1

                    ' Comparing a string with Nothing treats Nothing as "", so empty argument
                    ' members are skipped as well.
                    If ChartControl1.Series(i).ArgumentDataMember <> Nothing Then
                        ' Contains is an ordinal, case-sensitive substring test that Option
                        ' Compare Text does not affect, so "Total" also matches "SubTotal".
                        If ChartControl1.Series(i).ArgumentDataMember.ToString.Contains(FilterValue) Then
                            ChartControl1.Series(i).ArgumentDataMember = Nothing
                        Else
                            'does not affect the argument data member
                        End If
                    End If

                    ' Runs backwards so RemoveAt does not shift the indexes still to be visited;
                    ' with members [A, B] both matching, index 1 goes first, then index 0.
                    For v = ChartControl1.Series(i).ValueDataMembers.Count - 1 To 0 Step -1
                        If ChartControl1.Series(i).ValueDataMembers(v).ToString.Contains(FilterValue) Then ChartControl1.Series(i).ValueDataMembers.RemoveAt(v)
                    Next

                    ChartControl1.Series(i).DataSource = Nothing 'must reset the datasource to null because different tables allow different rows.

                    'INT-2108 To Remove the Existing filter containing the Having Value Criteria
                    Dim DataFilters As New ArrayList
                    ' Matches are collected first and removed afterwards, because removing from
                    ' DataFilters while For Each enumerates it would break the enumeration.
                    For Each dataFilterItem As DevExpress.XtraCharts.DataFilter In ChartControl1.Series(i).DataFilters
                        If dataFilterItem.ToString.Contains(FilterValue) = True Then
                            DataFilters.Add(dataFilterItem)
                        End If
                    Next
                    For iCount = 0 To DataFilters.Count - 1
                        ChartControl1.Series(i).DataFilters.Remove(DataFilters(iCount))
                    Next

                    If AddFilterValue Then
                        ' The summary function is cleared only on the AddFilterValue path, and
                        ' only when its text names the filter value.
                        If ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction <> Nothing Then
                            If ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction.ToString.Contains(FilterValue) Then
                                ChartControl1.Series(i).NumericSummaryOptions.SummaryFunction = Nothing
                            End If
                        End If
                    End If

                Next

                ' The retry relies on the message's second word being the field name. For a
                ' message like "Column Total not found", sParsedError(1) is "Total". A one-word
                ' message makes index 1 throw, and the outer Catch handles it.
                Try
                    ChartControl1.DataSource = ds
                Catch ex As Exception
                    ' A limit of -1 keeps every word of the message.
                    Dim sParsedError() As String = Split(ex.Message, " ", -1, CompareMethod.Text)

                    If sParsedError(1) = FilterValue Then
                        CreateSummaryData(ds, sParsedError(1), AddFilterValue, True)
                    Else
                        CreateSummaryData(ds, sParsedError(1), AddFilterValue, False)
                    End If

                End Try
            End If


        Catch ex As Exception
            Dim s As DialogResult  'required for vs2005 when leaving off end of statement
            ' Inner Try blocks catch binding errors first, so only other failures reach here. The
            ' error is logged with code 1500, then the user is pointed to the having clause.
            XMsgBox(appname, Globals.vwcase.View.ViewName, "  Exception = " & ex.Message, False, "Error Message  - CreateSummaryData", "Error", 1500, Globals.cimsdata.ReturnConnection(Globals.cimsdata.SelectedConnection))
            s = DevExpress.XtraEditors.XtraMessageBox.Show("Please check or change the Having Clause Criteria!", "VDM")

        End Try

    End Sub
    ''' <summary>
    ''' Each call creates a new thread. IsBackground lets the application exit without waiting for
    ''' it.
    ''' </summary>
    Private Sub GetSummaryData()
        UpdateThread = New Threading.Thread(UpdateThreadStart)
        UpdateThread.IsBackground = True
        UpdateThread.Name = "GetDataThread"
        UpdateThread.Start()
    End Sub
    ''' <summary>
    ''' Reloads the standard fields table and clears the filtered flag. It then queues
    ''' CreateSummaryThreadStart without waiting, so iar1 is never awaited.
    ''' </summary>
    Private Sub UpdateWindow()
        'When it has done its work, it invokes a dialog to handle it results
        Try
            Globals.BindingTableStandard = cCustomFields_Old.ReturnStandardFieldsBindingTable()
            ' Unlike SummaryBindingTable below, which receives a Copy, both globals now refer to
            ' the same table.
            Globals.BindingTableSummary = Globals.BindingTableStandard
            Globals.bSummaryFiltered = False
            SummaryBindingTable = Globals.BindingTableSummary.Copy
            MultipleFromSelectSingletonClass.ResetMultipleFrom(Globals.BindingTableStandard)
            Dim iar1 As IAsyncResult = BeginInvoke(CreateSummaryThreadStart)
        Catch ex As Exception
            XMsgBox(appname, Globals.vwcase.View.ViewName, "  Exception = " & ex.Message, False, "Error Message  - UpdateWindow", "Critical", 1550, Globals.cimsdata.ReturnConnection(Globals.cimsdata.SelectedConnection))

            ' The failure path restores the same controls that FinishSummary re-enables, so a
            ' failed update does not leave searching locked.
            btnSearch.Enabled = True
            btnViewSqlQuery.Enabled = True
            iOpen.Enabled = True
            RecentToolStripMenuItem.Enabled = True
            btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
            ResetToolStripMenuItem.Enabled = True

            tmrVDM.Enabled = False
            ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
            CaptureTimeStamp(vwcase.View)
            tmrSearch.Stop()

        End Try
    End Sub
    ''' <summary>
    ''' Order matters here: the summary is logged and bound, expressions are inserted, and a
    ''' snapshot copy is taken before the chart is updated with the chkcrystal_Click flag. The flag
    ''' is then reset so later runs start with it False.
    ''' </summary>
    Private Sub FinishSummary()
        WriteLogData("Summary", Globals.BindingTableSummary)

        BindSummary()
        InsertExpressions("Summary", dvgSummary.MainView, Globals.BindingTableSummary)
        SummaryBindingTable = Globals.BindingTableSummary.Copy()
        UpdateChartData(Globals.chkcrystal_Click)
        ChartControl1.RefreshData()
        ChartControl1.Refresh()

        Globals.chkcrystal_Click = False
        'Load Stuff from main UI component.

        CaptureTimeStamp(vwcase.View)

        BindSummary()

        btnSearch.Enabled = True
        btnViewSqlQuery.Enabled = True
        iOpen.Enabled = True
        RecentToolStripMenuItem.Enabled = True
        btnAbortSearch.Visibility = DevExpress.XtraBars.BarItemVisibility.Always
        ResetToolStripMenuItem.Enabled = True

        tmrVDM.Enabled = False
        ProgressBar1.Visibility = DevExpress.XtraBars.BarItemVisibility.Never
        CaptureTimeStamp(vwcase.View)
        tmrSearch.Stop()
        BindViewErrors()

        ApplySummaryDataTypeImages(Globals.BindingTableSummary)

        ' With 120 report rows and 45 filtered rows, the caption reads "#Rows
        ' ->[Report:120/Filtered:45".
        tssRowCount.Caption = "#Rows ->[Report:" & Globals.cimsdata.BindingTable.Rows.Count & "/Filtered:" & Globals.cimsdata.BindingTableFiltered.Rows.Count

        Try
            ' Any failure while reading the row count is ignored and leaves the caption unchanged.
            If Globals.BindingTableSummary.Rows.Count > 0 Then
                Me.nbiSummary.Caption = "#Groups"
            Else
                Me.nbiSummary.Caption = "Summary"
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Serialises the full layout of each details view. The view named DVGDetails goes into
    ''' View.DVGDetails and is rewound for reading. Any other view is saved into the first
    ''' AlternateDetails entry with the same name; views without a match are not saved. With no
    ''' views in the collection, MainView is saved instead.
    ''' </summary>
    Private Sub ReadDetailsLOV()
        If Me.dvgReportResults.ViewCollection.Count > 0 Then
            For ctr = 0 To Me.dvgReportResults.ViewCollection.Count - 1
                If Me.dvgReportResults.ViewCollection(ctr).Name = "DVGDetails" Then
                    Globals.vwcase.View.DVGDetails = New IO.MemoryStream
                    Me.dvgReportResults.ViewCollection(ctr).SaveLayoutToStream(Globals.vwcase.View.DVGDetails, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    Globals.vwcase.View.DVGDetails.Position = 0
                Else
                    Dim tempviewdef As ViewInfo = Globals.vwcase.ReturnView
                    For v As Integer = 0 To tempviewdef.AlternateDetails.Count - 1
                        If tempviewdef.AlternateDetails(v).Name = Me.dvgReportResults.ViewCollection(ctr).Name Then
                            tempviewdef.AlternateDetails(v).MemStream = New IO.MemoryStream
                            Me.dvgReportResults.ViewCollection(ctr).SaveLayoutToStream(tempviewdef.AlternateDetails(v).MemStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                            Exit For
                        End If
                    Next

                End If
            Next
        Else
            Globals.vwcase.View.DVGDetails = New IO.MemoryStream
            Me.dvgReportResults.MainView.SaveLayoutToStream(Globals.vwcase.View.DVGDetails, DevExpress.Utils.OptionsLayoutBase.FullLayout)
            Globals.vwcase.View.DVGDetails.Position = 0
        End If
    End Sub


    ''' <summary>
    ''' Works the same way as ReadDetailsLOV, but for the summary grid and AlternateSummary.
    ''' </summary>
    Private Sub ReadSummaryLOV()

        If Me.dvgSummary.ViewCollection.Count > 0 Then
            For ctr = 0 To Me.dvgSummary.ViewCollection.Count - 1
                If Me.dvgSummary.ViewCollection(ctr).Name = "DVGSummary" Then
                    Globals.vwcase.View.DVGSummary = New IO.MemoryStream
                    Me.dvgSummary.ViewCollection(ctr).SaveLayoutToStream(Globals.vwcase.View.DVGSummary, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                    Globals.vwcase.View.DVGSummary.Position = 0
                Else
                    Dim tempviewdef As ViewInfo = Globals.vwcase.ReturnView
                    For v As Integer = 0 To tempviewdef.AlternateSummary.Count - 1
                        If tempviewdef.AlternateSummary(v).Name = Me.dvgSummary.ViewCollection(ctr).Name Then
                            tempviewdef.AlternateSummary(v).MemStream = New IO.MemoryStream
                            Me.dvgSummary.ViewCollection(ctr).SaveLayoutToStream(tempviewdef.AlternateSummary(v).MemStream, DevExpress.Utils.OptionsLayoutBase.FullLayout)
                            Exit For
                        End If
                    Next

                End If
            Next
        Else
            Globals.vwcase.View.DVGSummary = New IO.MemoryStream
            Me.dvgSummary.MainView.SaveLayoutToStream(Globals.vwcase.View.DVGSummary, DevExpress.Utils.OptionsLayoutBase.FullLayout)
            Globals.vwcase.View.DVGSummary.Position = 0
        End If
    End Sub
    ''' <summary>
    ''' Replaces PivotInfo with a fresh stream holding the full pivot layout, rewound to the start
    ''' for later loading.
    ''' </summary>
    Private Sub ReadPivotLOV()
        Globals.vwcase.View.PivotInfo = New IO.MemoryStream
        Me.pvtDetails.SaveLayoutToStream(Globals.vwcase.View.PivotInfo, DevExpress.Utils.OptionsLayoutBase.FullLayout)
        Globals.vwcase.View.PivotInfo.Position = 0

    End Sub
    ''' <summary>
    ''' Save errors are ignored, which can leave ChartInfo as an empty or partly written stream.
    ''' </summary>
    Private Sub ReadChartLOV()
        Try
            Globals.vwcase.View.ChartInfo = New IO.MemoryStream
            Me.ChartControl1.SaveToStream(Globals.vwcase.View.ChartInfo)
            Globals.vwcase.View.ChartInfo.Position = 0
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ChkadvfilteringCheckedChanged()
        Me.txtHaving.Visible = True
    End Sub
    Private Sub ChkadvfilteringUnCheckedChanged()
        Me.txtHaving.Visible = False
    End Sub
    ''' <summary>
    ''' Accepts a drop as Move only when string data is offered.
    ''' </summary>
    Private Sub TxtHavingDragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

        If (e.Data.GetDataPresent(DataFormats.StringFormat)) Then
            e.Effect = DragDropEffects.Move
        End If
    End Sub
    ''' <summary>
    ''' The three ManageMed items act as a radio group. Checking one unchecks the other two and
    ''' stores its option. Unchecking an item leaves ManageMedOption unchanged.
    ''' </summary>
    Private Sub SelfpayToolStripMenuItemClick(sender As System.Object, e As EventArgs) Handles SelfpayToolStripMenuItem.ItemClick
        If Me.SelfpayToolStripMenuItem.Checked Then
            Me.InsuranceToolStripMenuItem.Checked = False
            Me.BothToolStripMenuItem.Checked = False
            Globals.vwcase.ReturnView.ManageMedOption = "Selfpay"
        End If
    End Sub
    Private Sub InsuranceToolStripMenuItemClick(sender As System.Object, e As EventArgs) Handles InsuranceToolStripMenuItem.ItemClick
        If Me.InsuranceToolStripMenuItem.Checked Then
            Me.SelfpayToolStripMenuItem.Checked = False
            Me.BothToolStripMenuItem.Checked = False
            Globals.vwcase.ReturnView.ManageMedOption = "Insurance"
        End If
    End Sub
    Private Sub BothToolStripMenuItemClick(sender As System.Object, e As EventArgs) Handles BothToolStripMenuItem.ItemClick
        If BothToolStripMenuItem.Checked Then
            SelfpayToolStripMenuItem.Checked = False
            InsuranceToolStripMenuItem.Checked = False
            Globals.vwcase.ReturnView.ManageMedOption = "Both"
        End If
    End Sub
    ''' <summary>
    ''' When checked, implied AND is turned on and advanced filtering off. When unchecked,
    ''' ManageADVF runs before advanced filtering is turned back on. In both cases,
    ''' ModifyMenuandONEXL runs last.
    ''' </summary>
    Private Sub ImpliedAndToolStripSelected(sender As System.Object, e As EventArgs) Handles ImpliedANDToolStripMenuItem.ItemClick
        If ImpliedANDToolStripMenuItem.Checked Then
            gcon.ImpliedandOption = True
            Globals.vwcase.View.AdvancedFilteringOption = False
            chkAdvFiltering.Checked = False
        Else
            ManageADVF()
            gcon.ImpliedandOption = False
            chkAdvFiltering.Checked = True
        End If
        ModifyMenuandONEXL()
    End Sub

    ''' <summary>
    ''' Clears bViewCanceled before the registration form's default instance is shown modelessly.
    ''' </summary>
    Private Sub RegisterVDM(sender As System.Object, e As System.EventArgs) Handles RegisterVDMToolStripMenuItem.ItemClick
        bViewCanceled = False
        My.Forms.RegisterVDM.Show()
    End Sub


End Class

End Namespace
