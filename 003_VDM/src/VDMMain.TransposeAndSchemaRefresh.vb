' Handles ribbon, grid and dialog events on the main form, mostly by copying a user choice into
' the view settings held in GlobalVars.RunInfo and flagging unsaved changes. The transpose and
' multi-query handlers rebind the detail or summary grid to a plain, transposed or per-query
' table. Each of those handlers shows an overlay progress panel, discards the saved grid layout,
' regenerates the columns, reapplies field formatting and data-type images, and logs errors
' instead of rethrowing them. Command-table helpers read the .vdmct files kept per selected
' connection, and small readers turn log-grid cells into typed values with fallback defaults. The
' chat entry point is blocked while a schema refresh or connection loading is in progress, and
' Option Compare Text makes every string =, <> and Select Case in this file case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraVerticalGrid.Events
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon

Partial Public Class VDMMain
    Inherits RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    ''' <summary>
    ''' Clears the finished report only after a Yes from the confirmation dialog. The report list,
    ''' sub-report links and sub-reports are replaced with new empty collections rather than
    ''' Nothing, so later readers still get usable lists.
    ''' </summary>
    Private Sub BtnDeleteFR_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDeleteFR.ItemClick
        Dim Response As New VDMYesNoMessageBox
        Response.LabelControl1.Text = "Are you sure you'd like to delete your Finished Report?  This action can not be undone."
        Response.YesNoType = "Delete Finished Report"
        Response.ShowDialog()

        ' Because of Option Compare Text, "yes" or "YES" would also match here. Any other answer
        ' leaves the report untouched.
        If Response.Response = "Yes" Then
            ' This edits the view returned by ReturnView, while most other handlers in this file
            ' write to RunInfo.View directly.
            Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView
            CurrentView.FinishedReport = New ArrayList
            CurrentView.SubReportLinks = New List(Of SubReportLink)
            CurrentView.SubReports = New List(Of FRSubReport)

            ' Resets the navigation captions to their plain labels now that the report content is
            ' gone.
            Me.NavBarItemFinishedReporting.Text = "Finished Reports"
            Me.nbiFinishedReportingDesigner.Caption = "Finished Reports Designer"
            Me.nbiFinishedReportingViewer.Caption = "Finished Reports Viewer"
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the ribbon check state into the active view's RedactQuery flag.
    ''' </summary>
    Private Sub ChkRedactQuery_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkRedactQuery.CheckedChanged
        If Me.ChkRedactQuery.Checked Then
            GlobalVars.RunInfo.View.RedactQuery = True
        Else
            GlobalVars.RunInfo.View.RedactQuery = False
        End If
    End Sub

    ''' <summary>
    ''' Reloads one command table from &lt;CommandTablesDirectory&gt;Command Tables\&lt;selected
    ''' connection&gt;\&lt;name&gt;.vdmct and swaps it into the view's CommandTables list by name.
    ''' No separator is inserted before "Command Tables", so the settings directory must already end
    ''' in one. If the file is absent, nothing changes. CT is passed ByVal, so reassigning it
    ''' affects only this local; the view is updated by the replacement loop below.
    ''' </summary>
    Private Sub UpdateCT(ByVal CT As CTable)
        Dim ConnectionSchema As ConnectionSchema = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)

        If File.Exists(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & CT.Name & ".vdmct") Then
            ' A fresh CTable keeps only the name, so nothing from the caller's instance carries
            ' into the reloaded table.
            CT = New CTable With {.Name = CT.Name}
            CT.ReadCommandTable(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & CT.Name & ".vdmct")

            ' Builds a field name for each command value. The name is wrapped in double quotes
            ' always for the one connection type tested here, and otherwise only when
            ' IdentifierNeedsDelimiters says so. For example, a value named My Col that needs
            ' delimiters becomes "My Col" with the quotes included.
            For i = 0 To CT.CValues.Count - 1
                Dim Field As New VDMField
                If ConnectionSchema.DConnection.Type = "Snowflake" Then
                    Field.FieldName = """" & CT.CValues(i).Name & """"
                Else
                    If GlobalVars.IdentifierNeedsDelimiters(CT.CValues(i).Name) Then
                        Field.FieldName = """" & CT.CValues(i).Name & """"
                    Else
                        Field.FieldName = CT.CValues(i).Name
                    End If
                End If
                ' Maps the value's data type string to an image index through
                ' SmartFilteringProcessing.
                Field.DataTypeIndex = SmartFilteringProcessing.ReturnImageFromDatatype(CT.CValues(i).DataType)
            Next

            ' Replaces only the first entry whose Name matches, and the match ignores case, so
            ' "orders" and "Orders" count as the same table. If no entry matches, the reloaded
            ' table is not added.
            For i = 0 To GlobalVars.RunInfo.View.CommandTables.Count - 1
                If GlobalVars.RunInfo.View.CommandTables(i).Name = CT.Name Then
                    GlobalVars.RunInfo.View.CommandTables(i) = CT
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the check state into the view's EmbededCommandTables flag.
    ''' </summary>
    Private Sub ChkEmbeddedCTs_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkEmbeddedCTs.CheckedChanged
        If Me.ChkEmbeddedCTs.Checked Then
            GlobalVars.RunInfo.View.EmbededCommandTables = True
        Else
            GlobalVars.RunInfo.View.EmbededCommandTables = False
        End If
    End Sub

    ''' <summary>
    ''' Any edit in the property grid marks the document as changed.
    ''' </summary>
    Private Sub PropertyGridVoV_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles PropertyGridVoV.CellValueChanged
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' Reads a .vdmct file line by line. Each line is expected to hold at least three !!-separated
    ''' parts: element 1 names the record kind and element 2 holds its payload. The CommandString
    ''' payload becomes the returned text; if several such lines exist, the last one wins, and with
    ''' none the result is "".
    ''' </summary>
    Private Function ReturnCommandText(ByVal TableName As String) As String
        Dim CurrentView As ViewInfo = GlobalVars.RunInfo.ReturnView
        Dim CVs As New List(Of CommandValue)
        Dim CommandText As String = ""
        Dim CommandTypeString() As String

        ' ReadAllLines throws if the file is missing, and nothing here catches it, so the
        ' exception reaches the caller.
        Dim strs() As String = System.IO.File.ReadAllLines(GlobalVars.VDMSettings.CommandTablesDirectory & "Command Tables\" & GlobalVars.AppConnections.SelectedConnection & "\" & TableName & ".vdmct")
        For i = 0 To strs.Count - 1
            CommandTypeString = Split(strs(i), "!!")
            Select Case CommandTypeString(1)
                Case "CommandField"
                    Dim CommandValue As New CommandValue
                    ' A CommandField payload is ||-separated into name, description, field name,
                    ' data type and end character, in that order. For example,
                    ' "Id||Key||ID||int||," gives Name Id, Description Key, FieldName ID, DataType
                    ' int and FieldEndCharacter ",".
                    Dim Value() As String = Split(CommandTypeString(2), "||")
                    CommandValue.Name = Value(0)
                    CommandValue.Description = Value(1)
                    CommandValue.FieldName = Value(2)
                    CommandValue.DataType = Value(3)
                    CommandValue.FieldEndCharacter = Value(4)
                    CVs.Add(CommandValue)
                Case "CommandString"
                    ' The file stores the command as a single line, so "<br/>" markers are turned
                    ' back into CRLF line breaks.
                    CommandText = CommandTypeString(2).Replace("<br/>", vbCrLf)
            End Select
        Next

        Return CommandText
    End Function
    ''' <summary>
    ''' Creates a white picture box filling the form on first use and reuses it afterwards. Each
    ''' call reapplies its name, docking and colour, makes it visible, and brings it to the front of
    ''' the z-order so it covers the other docked controls.
    ''' </summary>
    Private Sub ShowLoadingImage()
        If LoadingImage Is Nothing Then
            LoadingImage = New System.Windows.Forms.PictureBox()
            LoadingImage.Name = "Loading Image"
            LoadingImage.Dock = System.Windows.Forms.DockStyle.Fill
            LoadingImage.BackColor = System.Drawing.Color.White
            Me.Controls.Add(LoadingImage)
        End If

        LoadingImage.Name = "Loading Image"
        LoadingImage.Dock = System.Windows.Forms.DockStyle.Fill
        LoadingImage.BackColor = System.Drawing.Color.White
        Me.Controls.Add(LoadingImage)

        LoadingImage.Visible = True
        LoadingImage.BringToFront()
    End Sub

    ''' <summary>
    ''' Rebuilds the parameter grid's property list in its original order. Only the descriptor named
    ''' Name (matched without regard to case) is wrapped in MyPropertyDescriptor; all others pass
    ''' through unchanged.
    ''' </summary>
    Private Sub ParameterGrid_CustomPropertyDescriptors(sender As Object, e As CustomPropertyDescriptorsEventArgs) Handles ParameterGrid.CustomPropertyDescriptors
        Dim originalProperties As PropertyDescriptorCollection = e.Properties
        Dim newList As New List(Of PropertyDescriptor)()

        For Each prop As PropertyDescriptor In originalProperties
            If prop.Name = "Name" Then
                Dim readOnlyProp = New MyPropertyDescriptor(prop)
                newList.Add(readOnlyProp)
            Else
                newList.Add(prop)
            End If
        Next

        ' The grid reads only e.Properties, so the new collection must be assigned back for the
        ' change to take effect.
        Dim newCollection As New PropertyDescriptorCollection(newList.ToArray())
        e.Properties = newCollection
    End Sub

    Private Sub ParameterGrid_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles ParameterGrid.CellValueChanging
    End Sub

    ''' <summary>
    ''' Stores the flag on the view, and touches the picker only while the Details page is showing.
    ''' Turning transpose off first selects "Details", which raises the picker's change handler to
    ''' rebind the untransposed table whenever the selection actually changes, and only then hides
    ''' the picker.
    ''' </summary>
    Private Sub ChkTransposeDetail_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeDetail.CheckedChanged
        GlobalVars.RunInfo.View.TransposeDetail = ChkTransposeDetail.Checked

        If NavigationFrameMain.SelectedPage Is NavPageDetails Then
            If GlobalVars.RunInfo.View.TransposeDetail Then
                CmbTransposedDetails.Visible = True
            Else
                CmbTransposedDetails.SelectedItem = "Details"
                CmbTransposedDetails.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the detail toggle, using the Summary page and the "Summary" item.
    ''' </summary>
    Private Sub ChkTransposeSummary_CheckedChanged(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeSummary.CheckedChanged
        GlobalVars.RunInfo.View.TransposeSummary = ChkTransposeSummary.Checked

        If NavigationFrameMain.SelectedPage Is NavPageSummary Then
            If GlobalVars.RunInfo.View.TransposeSummary Then
                CmbTransposedSummary.Visible = True
            Else
                CmbTransposedSummary.SelectedItem = "Summary"
                CmbTransposedSummary.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the summary grid according to the picker text. "Summary" binds dtSummaryFiltered,
    ''' "Summary_Transposed" binds BindingTableSummaryTransposed, and any other text leaves the grid
    ''' as it is. Nothing runs when the filtered summary has no rows, even for the transposed
    ''' choice. Setting RestoreGridLayout to False and assigning a new empty DVGSummary stream drop
    ''' the layout saved for the previous column set.
    ''' </summary>
    Private Sub ChangeSummaryToFromTransposed()
        Dim ProgressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

        If GlobalVars.dtSummaryFiltered.Rows.Count > 0 Then
            GlobalVars.RestoreGridLayout = False
            Try

                ' The panel is opened inside the outer Try so that Finally always closes it.
                ' ProgressPanel starts as Nothing, so if ShowProgressPanel itself throws,
                ' CloseProgressPanel receives Nothing.
                ProgressPanel = ShowProgressPanel()

                Try
                    ' The case labels match without regard to case. A Nothing SelectedItem throws
                    ' here, and the exception is caught and logged with code 11012.
                    Select Case CmbTransposedSummary.SelectedItem.ToString

                        Case "Summary"
                            dvgSummary.DataSource = GlobalVars.dtSummaryFiltered
                            Dim v = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                            GlobalVars.RunInfo.View.DVGSummary = New MemoryStream
                            ' Clearing before PopulateColumns means the column set is generated
                            ' from the newly bound table alone.
                            v.Columns.Clear()
                            v.PopulateColumns()

                            ' The IsVoV flag decides whether formatting rules come from the VoV or
                            ' from the plain view.
                            If GlobalVars.RunInfo.IsVoV Then
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                            Else
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                            End If

                            ApplySummaryDataTypeImages(GlobalVars.dtSummaryFiltered)

                        Case "Summary_Transposed"
                            Dim v = CType(dvgSummary.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                            v.Columns.Clear()
                            GlobalVars.RunInfo.View.DVGSummary = New IO.MemoryStream
                            ' In this branch the grid is unbound before the transposed table is
                            ' attached, and RefreshData runs before the columns are regenerated.
                            dvgSummary.DataSource = Nothing
                            dvgSummary.DataSource = GlobalVars.AppConnections.BindingTableSummaryTransposed

                            v.RefreshData()
                            v.PopulateColumns()

                            If GlobalVars.RunInfo.IsVoV Then
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                            Else
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                            End If

                            ApplySummaryDataTypeImages(GlobalVars.AppConnections.BindingTableSummaryTransposed)
                    End Select
                Catch ex As Exception
                    ' Failures are logged and swallowed, so the grid may be left partly rebuilt;
                    ' the Finally still closes the panel.
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error changing selected summary table: " & ex.Message, False, "", "Error", 11012, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                End Try
            Finally
                CloseProgressPanel(ProgressPanel)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Binds the detail grid to the MultiQueryDS table named by the picker text, and does nothing
    ''' when there is no dataset or no table by that name. The lookup uses Text in some places and
    ''' SelectedItem in others, so the two must agree. A Nothing SelectedItem fails after the grid
    ''' is already bound and is logged with code 11011.
    ''' </summary>
    Private Sub ChangeDetailFromTransposedMultiQuery()
        Dim ProgressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

        If Not GlobalVars.RunInfo.MultiQueryDS Is Nothing Then
            If GlobalVars.RunInfo.MultiQueryDS.Tables.Contains(CmbMultiQuery.Text.ToString) Then
                GlobalVars.RestoreGridLayout = False
                Try

                    ProgressPanel = ShowProgressPanel()

                    Try
                        dvgReportResults.DataSource = GlobalVars.RunInfo.MultiQueryDS.Tables(CmbMultiQuery.Text.ToString)
                        Dim x As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView
                        ' A new empty DVGDetails stream discards the detail layout saved for the
                        ' previous table.
                        GlobalVars.RunInfo.View.DVGDetails = New MemoryStream
                        x.Columns.Clear()
                        x.PopulateColumns()

                        If GlobalVars.RunInfo.IsVoV Then
                            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                        Else
                            FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                        End If

                        ApplyDetailDataTypeImages(GlobalVars.RunInfo.MultiQueryDS.Tables(CmbMultiQuery.SelectedItem.ToString))

                        ' After the best fit, the caption shows the hit count and the search time.
                        ' For example, table Q1 with 250 rows and 95 seconds reads "Total Hits
                        ' (Q1): 250 (95 Seconds/1.58 Minutes)". N0 rounds the seconds, so 95.6 s
                        ' shows as 96.
                        ApplyBestFitAllOnTableSelection(True, False)
                        tssRowCount.Caption = String.Format("Total Hits ({0}): ", CmbMultiQuery.SelectedItem.ToString) & GlobalVars.RunInfo.MultiQueryDS.Tables(CmbMultiQuery.Text.ToString).Rows.Count & " (" & TotalSearchTime.TotalSeconds.ToString("N0") & " Seconds/" & TotalSearchTime.TotalMinutes.ToString("N2") & " Minutes)"
                    Catch ex As Exception
                        GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error changing selected detail table: " & ex.Message, False, "", "Error", 11011, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                    End Try
                Finally
                    CloseProgressPanel(ProgressPanel)
                End Try


            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebinds the detail grid: "Details" binds BindingTableFiltered and "Details_Transposed" binds
    ''' BindingTableFilteredTransposed. This is gated on the filtered table having rows. DetailProc
    ''' runs before the picker is read and sits outside the inner Try, so its exceptions are not
    ''' logged here; they propagate after the Finally closes the panel.
    ''' </summary>
    Private Sub ChangeDetailToFromTransposed()
        Dim ProgressPanel As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing

        If GlobalVars.AppConnections.BindingTableFiltered.Rows.Count > 0 Then
            GlobalVars.RestoreGridLayout = False
            Try

                ProgressPanel = ShowProgressPanel()

                DetailProc()
                Try
                    Select Case CmbTransposedDetails.SelectedItem.ToString

                        Case "Details"
                            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFiltered
                            Dim v = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                            GlobalVars.RunInfo.View.DVGDetails = New MemoryStream
                            v.Columns.Clear()
                            v.PopulateColumns()

                            If GlobalVars.RunInfo.IsVoV Then
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                            Else
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                            End If

                            ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFiltered)

                        Case "Details_Transposed"
                            dvgReportResults.DataSource = GlobalVars.AppConnections.BindingTableFilteredTransposed
                            Dim v = CType(dvgReportResults.MainView, DevExpress.XtraGrid.Views.Grid.GridView)
                            GlobalVars.RunInfo.View.DVGDetails = New MemoryStream
                            v.Columns.Clear()
                            v.PopulateColumns()

                            If GlobalVars.RunInfo.IsVoV Then
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.VoV)
                            Else
                                FormatDataGridViews.FormatDVGFields(GlobalVars.RunInfo.View)
                            End If

                            ApplyDetailDataTypeImages(GlobalVars.AppConnections.BindingTableFilteredTransposed)
                    End Select

                Catch ex As Exception
                    GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error changing selected detail table: " & ex.Message, False, "", "Error", 11011, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
                End Try
            Finally
                CloseProgressPanel(ProgressPanel)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Each picker change rebinds the detail grid.
    ''' </summary>
    Private Sub CmbTransposedDetails_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles CmbTransposedDetails.SelectedValueChanged
        ChangeDetailToFromTransposed()
    End Sub

    ''' <summary>
    ''' Each picker change rebinds the summary grid.
    ''' </summary>
    Private Sub CmbTransposedSummary_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles CmbTransposedSummary.SelectedValueChanged
        ChangeSummaryToFromTransposed()
    End Sub

    ''' <summary>
    ''' The click only marks the document dirty; CheckedChanged stores the flag itself.
    ''' </summary>
    Private Sub ChkTransposeDetail_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeDetail.ItemClick
        GlobalVars.ChangesMade()
    End Sub

    Private Sub ChkTransposeSummary_ItemClick(sender As Object, e As ItemClickEventArgs) Handles ChkTransposeSummary.ItemClick
        GlobalVars.ChangesMade()
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the box reads as checked at click time. The answer is left
    ''' in CancelDisableAdvFilter for other code to act on: Yes clears it and any other answer sets
    ''' it. When the box is unchecked, the flag keeps its previous value.
    ''' </summary>
    Private Sub chkAdvFiltering_Click(sender As Object, e As System.EventArgs) Handles chkAdvFiltering.Click
        If chkAdvFiltering.Checked = True Then
            Dim Response As New VDMYesNoMessageBox
            Response.LabelControl1.Text = "Disabling Advanced Filter may cause any changes made in the filter to be lost.  Standard filter will apply.  Would you like to continue?"
            Response.YesNoType = "Advanced Filter"
            Response.ShowDialog()

            If Response.Response = "Yes" Then
                CancelDisableAdvFilter = False
            Else
                CancelDisableAdvFilter = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dialog is seeded with the current splitter, and the new value is saved only when it is
    ''' non-empty and the dialog was not canceled, so the splitter can never be set to "" here. Any
    ''' exception is swallowed without logging.
    ''' </summary>
    Private Sub BtnEditMultiQuerySplitter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditMultiQuerySplitter.ItemClick
        Try
            Dim Message As New VDMInputBox With {
                .InputQuestion = "Please enter the Splitter Value for Multi Queries",
                .InputType = "Set Multi Query Splitter",
                .InputValue = GlobalVars.RunInfo.View.MultiQuerySplitter
            }
            Message.ShowDialog()
            If Message.InputValue <> "" Then
                If Not Message.Canceled Then
                    GlobalVars.RunInfo.View.MultiQuerySplitter = Message.InputValue
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Picking another query result switches the detail grid to that table.
    ''' </summary>
    Private Sub CmbMultiQuery_SelectedValueChanged(sender As Object, e As EventArgs) Handles CmbMultiQuery.SelectedValueChanged
        ChangeDetailFromTransposedMultiQuery()
    End Sub

    ''' <summary>
    ''' Same flow as the query splitter, but for MultiQueryNameSplitter.
    ''' </summary>
    Private Sub BtnEditMultiQueryNameSplitter_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnEditMultiQueryNameSplitter.ItemClick
        Try
            Dim Message As New VDMInputBox With {
                .InputQuestion = "Please enter the Splitter Value for Multi Query Names",
                .InputType = "Set Multi Query Name Splitter",
                .InputValue = GlobalVars.RunInfo.View.MultiQueryNameSplitter
            }
            Message.ShowDialog()
            If Message.InputValue <> "" Then
                If Not Message.Canceled Then
                    GlobalVars.RunInfo.View.MultiQueryNameSplitter = Message.InputValue
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stores the palette caption and writes the options file before the linking table is restyled,
    ''' so the saved choice is already current when the refresh runs.
    ''' </summary>
    Private Sub SkinPaletteRibbonGalleryBarItem1_GalleryItemClick(sender As Object, e As DevExpress.XtraBars.Ribbon.GalleryItemClickEventArgs) Handles SkinPaletteRibbonGalleryBarItem1.GalleryItemClick
        GlobalVars.CurrentPallette = e.Item.Caption
        UpdateOptionsFile.WriteOptions()

        RefreshLinkingTableThemeAfterThemeChange()
    End Sub

    ''' <summary>
    ''' Logs each deletion with its subject and the current appointment total, adding the recurrence
    ''' ID for recurring appointments. For example: "Deleting Appointment, Name:Standup, Total
    ''' Appointments:12 (DB)". e.Cancel is never set, so deletion always proceeds; a failure to read
    ''' the appointment is logged with code 8051 and does not block it either.
    ''' </summary>
    Private Sub SchedulerDataStorage1_AppointmentDeleting(sender As Object, e As PersistentObjectCancelEventArgs) Handles SchedulerDataStorage1.AppointmentDeleting
        Try
            Dim Appointment As Appointment = CType(e.Object, Appointment)

            GlobalVars.WriteLog(GlobalVars.ProcessID, "", $"Deleting {If(Appointment.IsRecurring, "Recurring Appointment", "Appointment")}{If(Appointment.IsRecurring, ", ID:" & Appointment.RecurrenceInfo.Id.ToString, "")}, Name:{Appointment.Subject}, Total Appointments:{GetTotalAppointments()} (DB)", False, "EditAppointmentFormShowing", "Info", 8050, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        Catch ex As Exception
            GlobalVars.WriteLog(GlobalVars.ProcessID, "", "Error reading appointment during Deleting", False, "EditAppointmentFormShowing", "Info", 8051, GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection), Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Only a right-click on the Message column records the row handle and the grid's name for the
    ''' popup menu's handlers, then opens the menu at the cursor. Other clicks are ignored.
    ''' </summary>
    Private Sub GridView7_RowCellClick(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowCellClickEventArgs) Handles GridView7.RowCellClick
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            If e.Column Is GridView7.Columns("Message") Then
                SelectedLogRowNumber = e.RowHandle
                SelectedGridLogs = "GridView7"
                PMLogs.ShowPopup(System.Windows.Forms.Control.MousePosition)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or DBNull, so callers cannot tell a missing value apart from an empty
    ''' one.
    ''' </summary>
    Private Function GetGridStringValue(view As GridView, rowHandle As Integer, columnName As String) As String
        Dim value As Object = view.GetRowCellValue(rowHandle, view.Columns(columnName))
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return ""
        End If
        Return Convert.ToString(value)
    End Function

    ''' <summary>
    ''' Round-trips the cell through a string into Integer.TryParse. "12" gives 12, while "12.5",
    ''' "abc", Nothing and DBNull all give 0.
    ''' </summary>
    Private Function GetGridIntegerValue(view As GridView, rowHandle As Integer, columnName As String) As Integer
        Dim value As Object = view.GetRowCellValue(rowHandle, view.Columns(columnName))
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return 0
        End If
        Dim numberValue As Integer
        If Integer.TryParse(Convert.ToString(value), numberValue) Then
            Return numberValue
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Parses the cell's string form with the current culture. Date.MinValue stands for both
    ''' missing and unparsable cells.
    ''' </summary>
    Private Function GetGridDateValue(view As GridView, rowHandle As Integer, columnName As String) As Date
        Dim value As Object = view.GetRowCellValue(rowHandle, view.Columns(columnName))
        If value Is Nothing OrElse Convert.IsDBNull(value) Then
            Return Date.MinValue
        End If
        Dim dateValue As Date
        If Date.TryParse(Convert.ToString(value), dateValue) Then
            Return dateValue
        End If
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Version.TryParse needs two to four numeric parts, so "2.1.3" gives 2.1.3, but "7", "v2" and
    ''' a blank cell all give 0.0.
    ''' </summary>
    Private Function GetGridVersionValue(view As GridView, rowHandle As Integer, columnName As String) As Version
        Dim value As String = GetGridStringValue(view, rowHandle, columnName)
        If String.IsNullOrWhiteSpace(value) Then
            Return New Version(0, 0)
        End If
        Dim versionValue As Version = Nothing
        If Version.TryParse(value, versionValue) Then
            Return versionValue
        End If
        Return New Version(0, 0)
    End Function

    ''' <summary>
    ''' Returns True, after showing an explanation, only when an active schema-refresh snapshot
    ''' exists for the selected connection and it is not a retrieval-index refresh; retrieval-index
    ''' refreshes do not block. A blank snapshot name falls back to "the selected connection" in the
    ''' message.
    ''' </summary>
    Private Function IsBridgitUnavailableForSchemaRefresh() As Boolean
        Dim schemaSnapshot = KnowledgeSchemaRefreshJobManager.TryGetActiveSnapshot(ResolveActiveBridgitConnectionName())
        If schemaSnapshot Is Nothing OrElse schemaSnapshot.IsRetrievalIndexRefresh Then
            Return False
        End If

        Dim connectionNameText As String = If(String.IsNullOrWhiteSpace(schemaSnapshot.ConnectionName), "the selected connection", schemaSnapshot.ConnectionName)
        Dim refreshProgressText As String = BuildSchemaRefreshProgressMessage(schemaSnapshot)
        XtraMessageBox.Show(Me,
                            $"Bridgit is not available while Refresh Schema is running for {connectionNameText}." & Environment.NewLine & Environment.NewLine &
                            refreshProgressText & Environment.NewLine & Environment.NewLine &
                            "Bridgit will be available again after Refresh Schema completes.",
                            "Ask Bridgit",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        Return True
    End Function

    ''' <summary>
    ''' Returns the trimmed selected connection name, or "" when it is Nothing or when reading it
    ''' throws.
    ''' </summary>
    Private Shared Function ResolveActiveBridgitConnectionName() As String
        Try
            Return If(GlobalVars.AppConnections.SelectedConnection, "").Trim
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Joins the status (or a default), the detail text if any, and the elapsed time, one per line.
    ''' A start time later than now is clamped to zero elapsed. Hours are floored rather than
    ''' wrapped: 1h 5m 9s gives "01:05:09", 26h gives "26:00:00", and 3m 7s gives "03:07".
    ''' </summary>
    Private Shared Function BuildSchemaRefreshProgressMessage(snapshot As KnowledgeSchemaRefreshJobSnapshot) As String
        If snapshot Is Nothing Then
            Return "Refresh Schema is still running."
        End If

        Dim statusText As String = If(snapshot.StatusText, "").Trim
        If String.IsNullOrWhiteSpace(statusText) Then
            statusText = "Refresh Schema is still running"
        End If

        Dim detailText As String = If(snapshot.DetailText, "").Trim
        Dim elapsed As TimeSpan = DateTime.UtcNow - snapshot.StartedAtUtc
        If elapsed < TimeSpan.Zero Then
            elapsed = TimeSpan.Zero
        End If

        Dim elapsedText As String
        If elapsed.TotalHours >= 1 Then
            elapsedText = $"{CInt(Math.Floor(elapsed.TotalHours)):00}:{elapsed.Minutes:00}:{elapsed.Seconds:00}"
        Else
            elapsedText = $"{elapsed.Minutes:00}:{elapsed.Seconds:00}"
        End If

        Dim lines As New List(Of String) From {statusText}
        If Not String.IsNullOrWhiteSpace(detailText) Then
            lines.Add(detailText)
        End If
        lines.Add($"Elapsed: {elapsedText}")
        Return String.Join(Environment.NewLine, lines)
    End Function

    ''' <summary>
    ''' Applies two gates in order: schema refresh first (that check shows its own message), then
    ''' connection loading. The standalone chat form opens only if neither blocks.
    ''' </summary>
    Private Sub BtnOpenBridgit_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnOpenBridgit.ItemClick
        If IsBridgitUnavailableForSchemaRefresh() Then
            Return
        End If
        If IsAskBridgitConnectionInitializationBusy() Then
            XtraMessageBox.Show(Me,
                                "Ask Bridgit is not available until the selected connection finishes loading tables and schema metadata. Please try again after connection loading completes.",
                                "Ask Bridgit",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Information)
            Return
        End If
        ShowBuilderChatStandaloneForm()
    End Sub

    ''' <summary>
    ''' Reports busy when AppConnections.InThread is set, or when the selected connection object is
    ''' in LoadingConnectionTables. No selection, an unknown connection, a missing loading list, or
    ''' any exception counts as not busy.
    ''' </summary>
    Private Shared Function IsAskBridgitConnectionInitializationBusy() As Boolean
        Try
            If GlobalVars.AppConnections.InThread Then
                Return True
            End If

            Dim selectedConnectionName As String = If(GlobalVars.AppConnections.SelectedConnection, "").Trim
            If String.IsNullOrWhiteSpace(selectedConnectionName) Then
                Return False
            End If

            Dim selectedConnection = GlobalVars.AppConnections.ReturnConnection(selectedConnectionName)
            If selectedConnection Is Nothing OrElse GlobalVars.AppConnections.LoadingConnectionTables Is Nothing Then
                Return False
            End If

            Return GlobalVars.AppConnections.LoadingConnectionTables.Contains(selectedConnection)
        Catch
            Return False
        End Try
    End Function


End Class
