' Builds per-group totals into extra columns of the filtered binding table, and handles session
' timers, decrypting connection-profile values, running scheduled views, CSV export and several
' menu clicks on the main form. ProcessGroupTotals reads GroupTotalsInfo and
' AppConnections.BindingTableFiltered, adds one "GroupTotal" column per entry, then rebinds
' dvgReportResults. AutoScheduleInitiateSearch loads the view or view-of-views named by
' CQVFileName. For a single view it applies WebViewParameters through SetExportWebParameters
' before calling VDMInitiateSearch. Option Compare Text makes the plain string comparisons in this
' file case-insensitive.
Option Compare Text

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm
    Implements IAdvancedQueryAutocompleteHost

    'Process group totals by creating a datatable for each group and adding and populating a temp column for each group
    Private Sub ProcessGroupTotals()
        ' Each GroupTotalsInfo entry is an ArrayList whose item 0 is the array of grouping field
        ' names and item 1 is the name of the column to sum. Entry i produces the column
        ' "GroupTotal" & i. An entry with a field count other than 1 or 2 matches no Case, so no
        ' column is added for it.
        For i = 0 To GroupTotalsInfo.Count - 1
            Dim GrpTotaldtRowArray As New ArrayList
            Dim GrpTotLevelArrayList As ArrayList = GroupTotalsInfo(i)
            Dim grpTotFields() As String = GrpTotLevelArrayList(0)
            Select Case grpTotFields.Count
                Case 1

                    ' Collects the distinct values of the grouping field in first-seen order. For
                    ' example, Region values East, West, East give the list [East, West].
                    For Each dtr As DataRow In AppConnections.BindingTableFiltered.Rows
                        If grpTotaldtRowArray.Contains(dtr(grpTotFields(0))) Then

                        Else
                            grpTotaldtRowArray.Add(dtr(grpTotFields(0)))
                        End If
                    Next

                    Dim dvw As New DataView(AppConnections.BindingTableFiltered)
                    Dim GrpTempNetTot As New ArrayList
                    For j = 0 To grpTotaldtRowArray.Count - 1
                        Dim TempSearchCriteria As String = ""
                        ' Single quotes are doubled so the value stays inside the quoted RowFilter
                        ' literal. For example, O'Neil becomes [Region]='O''Neil'.
                        TempSearchCriteria = "[" & grpTotFields(0) & "]='" & CStr(grpTotaldtRowArray(j)).Replace("'", "''") & "'"

                        dvw.RowFilter = TempSearchCriteria
                        ' ToTable copies the filtered rows into a separate table. Renaming the sum
                        ' column there gives Compute a fixed name and leaves BindingTableFiltered
                        ' unchanged. GrpTempNetTot keeps the same index order as the
                        ' distinct-value list. For example, amounts 10 and 7 for East and 5 for
                        ' West give sums [17, 5].
                        Dim datatable As DataTable = dvw.ToTable()
                        datatable.Columns.Item(GrpTotLevelArrayList(1)).ColumnName = "GroupTotalSumColumn"
                        GrpTempNetTot.Add(datatable.Compute("sum(GroupTotalSumColumn)", String.Empty))
                    Next

                    ' Finds the column index of each grouping field, taking the first column whose
                    ' name matches. Case 1 reads only the first index.
                    Dim GrpTotFldPosition As New ArrayList
                    For tg = 0 To grpTotFields.Count - 1
                        For y = 0 To AppConnections.BindingTableFiltered.Columns.Count - 1

                            If grpTotFields(tg) = AppConnections.BindingTableFiltered.Columns(y).ColumnName Then
                                GrpTotFldPosition.Add(y)
                                Exit For
                            End If
                        Next
                    Next
                    ' The column is added only after all sums are computed, so the filtered copies
                    ' above do not contain it.
                    AppConnections.BindingTableFiltered.Columns.Add("GroupTotal" & CStr(i), Type.GetType("System.Decimal"))

                    ' Each row gets the sum of the first distinct value that equals its grouping
                    ' field. In the example every East row receives 17 and every West row receives
                    ' 5.
                    For Each dtrRow As DataRow In AppConnections.BindingTableFiltered.Rows
                        For d = 0 To grpTotaldtRowArray.Count - 1
                            If dtrRow.Item(GrpTotFldPosition(0)) = CStr(grpTotaldtRowArray(d)) Then
                                dtrRow(("GroupTotal" & CStr(i))) = GrpTempNetTot(d)
                                Exit For
                            End If
                        Next
                    Next
                Case 2

                    ' The two field values are joined with a null character into one key, so a
                    ' pair such as East and Q1 counts as one distinct group. Split later separates
                    ' the key back into its two parts.
                    For Each dtr As DataRow In AppConnections.BindingTableFiltered.Rows
                        If grpTotaldtRowArray.Contains(dtr(grpTotFields(0)) & vbNullChar & dtr(grpTotFields(1))) Then

                        Else
                            grpTotaldtRowArray.Add(dtr(grpTotFields(0)) & vbNullChar & dtr(grpTotFields(1)))
                        End If
                    Next
                    Dim dvw As New DataView(AppConnections.BindingTableFiltered)
                    Dim GrpTempNetTot As New ArrayList
                    For j = 0 To grpTotaldtRowArray.Count - 1
                        Dim TempSearchCriteria As String = ""
                        Dim Filter() As String = Split(grpTotaldtRowArray(j), vbNullChar)
                        ' Both values are quote-escaped and combined with AND, so each sum covers
                        ' only the rows that match both fields.
                        TempSearchCriteria = "[" & grpTotFields(0) & "]='" & Filter(0).Replace("'", "''") & "' AND [" & grpTotFields(1) & "]='" & Filter(1).Replace("'", "''") & "'"

                        dvw.RowFilter = TempSearchCriteria
                        Dim datatable As DataTable = dvw.ToTable()
                        datatable.Columns.Item(GrpTotLevelArrayList(1)).ColumnName = "GroupTotalSumColumn"
                        GrpTempNetTot.Add(datatable.Compute("sum(GroupTotalSumColumn)", String.Empty))
                    Next

                    Dim GrpTotFldPosition As New ArrayList
                    For tg = 0 To grpTotFields.Count - 1
                        For y = 0 To AppConnections.BindingTableFiltered.Columns.Count - 1

                            If grpTotFields(tg) = AppConnections.BindingTableFiltered.Columns(y).ColumnName Then
                                GrpTotFldPosition.Add(y)
                                Exit For
                            End If
                        Next
                    Next
                    AppConnections.BindingTableFiltered.Columns.Add("GroupTotal" & CStr(i), Type.GetType("System.Decimal"))

                    For Each dtrRow As DataRow In AppConnections.BindingTableFiltered.Rows
                        For d = 0 To grpTotaldtRowArray.Count - 1
                            Dim RowValues() As String = Split(grpTotaldtRowArray(d), vbNullChar)
                            ' A row takes a pair's sum only when both grouping columns match the
                            ' split key parts.
                            If dtrRow.Item(GrpTotFldPosition(0)) = RowValues(0) And dtrRow.Item(GrpTotFldPosition(1)) = RowValues(1) Then
                                dtrRow(("GroupTotal" & CStr(i))) = GrpTempNetTot(d)
                                Exit For
                            End If
                        Next
                    Next

            End Select
        Next
        ' Rebinding the grid makes the newly added GroupTotal columns visible.
        dvgReportResults.DataSource = AppConnections.BindingTableFiltered
    End Sub

    ''' <summary>
    ''' Only one of the two timers stays running. A persistent connection uses the heartbeat, and
    ''' any other connection uses the idle timeout.
    ''' </summary>
    Public Sub EnableTimers()
        If VDMSettings.PersistentConnection Then
            'Reset timer and timeout
            Me.TmrHeartbeat.Enabled = False
            Me.TmrHeartbeat.Enabled = True
            Me.TmrIdleTimeout.Enabled = False
        Else
            ' Turning the timer off and on again restarts its interval, so the idle period starts
            ' counting from this call.
            Me.TmrIdleTimeout.Enabled = False
            Me.TmrIdleTimeout.Enabled = True
            Me.TmrHeartbeat.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a Simple3Des object keyed with Password and returns the decrypted CipherText.
    ''' </summary>
    Public Function DecodeItem(ByVal CipherText As String, ByVal Password As String) As String
        Dim VDMDecryption As New Simple3Des(Password)
        Return VDMDecryption.DecryptData(CipherText)
    End Function

    ''' <summary>
    ''' Routes one profile value to its VDMConnectionProfile field, chosen by VariableName. An
    ''' unknown name matches no Case and changes nothing.
    ''' </summary>
    Public Sub ConnectionProfileDecoding(ByVal CipherText As String, ByVal Password As String, ByVal VariableName As String)
        Dim VDMDecryption As New Simple3Des(Password)
        Try
            Select Case VariableName
                Case "Server"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginServer = PlaintText
                Case "Database"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginDatabase = PlaintText
                Case "DatabaseLoginUserName"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginUserName = PlaintText
                Case "DatabaseLoginPassword"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginPassword = PlaintText
                ' TrustedConnection, PrefixSchema and QuickLogon are stored exactly as passed,
                ' without decryption.
                Case "TrustedConnection"
                    VDMConnectionProfile.LoginTrustedConnection = CipherText
                Case "ConnectionType"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginConnectionType = PlaintText
                Case "DSN"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginDSN = PlaintText
                Case "SelectProduct"
                    Dim PlaintText As String
                    PlaintText = VDMDecryption.DecryptData(CipherText)
                    VDMConnectionProfile.LoginSelectProduct = PlaintText
                Case "PrefixSchema"
                    VDMConnectionProfile.LoginPrefixSchema = CipherText
                Case "QuickLogon"
                    VDMConnectionProfile.LoginQuickLogon = CipherText
            End Select
        Catch ex As Exception
            ' Any exception, including a failed decryption, sets ConnectionProfileLoadFailed. The
            ' profile field for that name keeps its earlier value.
            ConnectionProfileLoadFailed = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first VoV job whose ViewName matches, ignoring case. When nothing matches it
    ''' returns a new ViewInfo rather than Nothing.
    ''' </summary>
    Private Function GetViewFromVoV(ByVal ViewName As String) As ViewInfo
        For i = 0 To RunInfo.VoV.VoVJobs.Count - 1
            If RunInfo.VoV.VoVJobs.Item(i).ViewName = ViewName Then
                Return RunInfo.VoV.VoVJobs.Item(i)
            End If
        Next
        Return New ViewInfo
    End Function

    Private Sub SetExportWebParameters()
        Dim SearchView As ViewInfo = RunInfo.ReturnView
        ' Each WebViewParameters entry has the form name!!value. It is matched to a view parameter
        ' whose name, with "?" removed, equals name. An entry without "!!" yields one part and is
        ' skipped by the Param.Count check.
        If Not WebViewParameters Is Nothing Then
            For i = 0 To WebViewParameters.Count - 1
                Dim Param() As String = Split(WebViewParameters(i), "!!")
                For j = 0 To SearchView.Parameters.Count - 1
                    Select Case Param.Count > 1 AndAlso SearchView.Parameters(j).Name.Replace("?", "") = Param(0)
                        Case True
                            Select Case SearchView.Parameters(j).Type
                                Case "Combobox"
                                    Select Case SearchView.Parameters(j).DataType
                                        Case "None"
                                            SearchView.Parameters(j).Value = Param(1)
                                        Case "String"
                                            ' When an ObjectIdentifier is set, any copies of it
                                            ' are stripped from the incoming value before the
                                            ' value is wrapped in it. For example, the identifier
                                            ' ' with the value 'ABC' gives 'ABC', not ''ABC''.
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, "") & SearchView.Parameters(j).ObjectIdentifier
                                            Else
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1) & SearchView.Parameters(j).ObjectIdentifier
                                            End If
                                        Case "DateTime"
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, "") & SearchView.Parameters(j).ObjectIdentifier
                                            Else
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1) & SearchView.Parameters(j).ObjectIdentifier
                                            End If
                                        Case Else
                                            SearchView.Parameters(j).Value = Param(1)
                                    End Select
                                Case "Value"
                                    Select Case SearchView.Parameters(j).DataType
                                        Case "None"
                                            SearchView.Parameters(j).Value = Param(1)
                                        Case "String"
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, "") & SearchView.Parameters(j).ObjectIdentifier
                                            Else
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1) & SearchView.Parameters(j).ObjectIdentifier
                                            End If
                                        Case "DateTime"
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, "") & SearchView.Parameters(j).ObjectIdentifier
                                            Else
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1) & SearchView.Parameters(j).ObjectIdentifier
                                            End If
                                        Case Else
                                            SearchView.Parameters(j).Value = Param(1)
                                    End Select
                                Case "Date Time Picker"
                                    Select Case SearchView.Parameters(j).DataType
                                        Case "None"
                                            SearchView.Parameters(j).Value = Param(1)
                                        Case "String"
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, "") & SearchView.Parameters(j).ObjectIdentifier
                                            Else
                                                SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & Param(1) & SearchView.Parameters(j).ObjectIdentifier
                                            End If
                                        Case "DateTime"
                                            If SearchView.Parameters(j).ObjectIdentifier <> "" Then
                                                ' The value is parsed as a DateTime with the current
                                                ' culture. With NLSDates on it is written as
                                                ' yyyy-MM-dd. Otherwise the default
                                                ' DateTime-to-string conversion is used.
                                                Dim RmvObjIdent As DateTime = CType(Param(1).Replace(SearchView.Parameters(j).ObjectIdentifier, ""), DateTime)
                                                If VDMSettings.NLSDates Then
                                                    SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & RmvObjIdent.ToString("yyyy-MM-dd") & SearchView.Parameters(j).ObjectIdentifier
                                                Else
                                                    SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & RmvObjIdent & SearchView.Parameters(j).ObjectIdentifier
                                                End If
                                            Else
                                                Dim RmvObjIdent As DateTime = CType(Param(1), DateTime)
                                                If VDMSettings.NLSDates Then
                                                    SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & RmvObjIdent.ToString("yyyy-MM-dd") & SearchView.Parameters(j).ObjectIdentifier
                                                Else
                                                    SearchView.Parameters(j).Value = SearchView.Parameters(j).ObjectIdentifier & RmvObjIdent & SearchView.Parameters(j).ObjectIdentifier
                                                End If
                                            End If
                                        Case Else
                                            SearchView.Parameters(j).Value = Param(1)
                                    End Select
                                ' IN values are stored without wrapping or parsing.
                                Case "IN"
                                    SearchView.Parameters(j).Value = Param(1)
                            End Select
                            ' Only the first view parameter with a matching name is set. A Type
                            ' that matches no Case sets nothing and still ends the search.
                            Exit For
                    End Select
                Next
            Next
        End If

    End Sub

    Private Sub AutoScheduleInitiateSearch()
        ' Extensions VDM and VDME open a single view, and VDMV and VDMVE open a view of views. A
        ' file name with any other ending does nothing.
        If CQVFileName.ToUpper.EndsWith("VDM") Or CQVFileName.ToUpper.EndsWith("VDME") Then
            ' When a view of views is already loaded, the named job is taken from it and its
            ' values are shown on the form. Otherwise the view file is loaded from disk.
            If RunInfo.IsVoV Then
                RunInfo.View = GetViewFromVoV(CQVFileName)
                PopulateFormFromView(RunInfo.View, False)
            Else
                RunInfo.View = LoadView(CQVFileName, False, False, Nothing)
            End If
            SetConnectionStatusAndInfo(AppConnections.ReturnConnection(AppConnections.SelectedConnection), False)
            Me.Text = GetFormText(CQVFileName)
            OpenedVDMFile = True
            HasSavedData = False
            ' Clearing the saved detail data and HasSavedData before the search makes
            ' VDMInitiateSearch start from empty results.
            RunInfo.View.SavedDetailData = New DataTable
            ' Web parameters are applied after the view is loaded, so they override the loaded
            ' parameter values before the search starts.
            SetExportWebParameters()
            VDMInitiateSearch()
        ElseIf CQVFileName.ToUpper.EndsWith("VDMV") Or CQVFileName.ToUpper.EndsWith("VDMVE") Then
            Me.Text = GetFormText(CQVFileName)
            ' The view-of-views path sets RunInfo.VoV and IsVoV before the search and does not
            ' apply web parameters.
            MatchRDLParameters = True
            VoVJobName = CQVFileName
            RunInfo.VoV = LoadView(CQVFileName, False, False, Nothing)
            RunInfo.IsVoV = True
            HasSavedData = False
            RunInfo.VoV.SavedDetailData = New DataTable
            VDMInitiateSearch()
        End If
    End Sub

    ''' <summary>
    ''' ReleaseComObject throws for an object that is not a COM object, and the catch swallows that.
    ''' GC.Collect in Finally runs in every case. Because obj is passed ByVal, setting it to Nothing
    ''' clears only the local copy, not the caller's variable.
    ''' </summary>
    Private Sub ReleaseObject(ByVal obj As Object)
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Despite its name, the DataGridView parameter is a DataTable. CreateText creates the file or
    ''' overwrites an existing one.
    ''' </summary>
    Public Sub SubExportDGVToCSV(ByVal strExportFileName As String, ByVal DataGridView As DataTable, _
                                 ByVal blnWriteColumnHeaderNames As Boolean, Optional ByVal strDelimiterType As String = ",")
        Dim swExportFile As System.IO.StreamWriter = Nothing
        Try
            swExportFile = System.IO.File.CreateText(strExportFileName)


            Dim strDelimiter As String
            strDelimiter = strDelimiterType

            Dim intNumberOfColumns As Integer
            ' Holds the last column index, so the delimiter goes between columns and never after
            ' the last one. A table with no columns gives -1, so each written line is empty.
            intNumberOfColumns = DataGridView.Columns.Count - 1

            Dim strExportLine As String
            strExportLine = ""

            If blnWriteColumnHeaderNames Then
                Dim intCurrentColumn As Integer

                For intCurrentColumn = 0 To intNumberOfColumns
                    ' Delimiter characters are removed instead of quoted. For example, with a
                    ' comma delimiter the value 1,000 is written as 1000.
                    Dim strTemp As String = Replace(DataGridView.Columns(intCurrentColumn).ColumnName, strDelimiter, "")
                    strExportLine += strTemp & IIf(intCurrentColumn < intNumberOfColumns, strDelimiter, "")
                Next
                swExportFile.WriteLine(strExportLine)
            End If

            Dim intCurrentRow As Integer

            For intCurrentRow = 0 To DataGridView.Rows.Count - 1

                strExportLine = ""

                For intRowColumn = 0 To intNumberOfColumns
                    ' ToString turns DBNull into an empty field.
                    Dim tempString As String = Replace(DataGridView.Rows(intCurrentRow).Item(intRowColumn).ToString, strDelimiter, "")
                    strExportLine += tempString & IIf _
                            (intRowColumn < _
                             intNumberOfColumns, strDelimiter, "")
                Next

                swExportFile.WriteLine(strExportLine)

            Next
            swExportFile.Close()
        Catch ex As Exception
            ' A failure is logged with code 904, and the writer is closed so the file handle is
            ' released.
            WriteLog(ProcessID, RunInfo.View.ViewName, "Error exporting data. " _
                     & ex.Message, False, "ExportDGVtoCSV", "Error", 904, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
            If swExportFile IsNot Nothing Then
                Try
                    swExportFile.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

    Private Sub ChkClientSideGrouping_Click(sender As Object, e As EventArgs) Handles chkClientSideGrouping.ItemClick
        ' Turning client-side grouping on also turns the summary-only view and its menu check off.
        ' Turning it off leaves the summary-only setting as it is.
        If chkClientSideGrouping.Checked = True Then
            RunInfo.View.CSGrouping = True
            tssClientSideGrouping.Caption = "CSG Enabled"
            RunInfo.View.SummaryOnlyView = False
            SummaryOnlyViewToolStripMenuItem.Checked = False
        ElseIf chkClientSideGrouping.Checked = False Then
            RunInfo.View.CSGrouping = False
            tssClientSideGrouping.Caption = "CSG Disabled"
        End If
    End Sub

    'Process Large List tables
    Private Sub VDMLargeListProcessing(ByVal Con As ConnectionSchema)
        ' Every large-list name yields one copy of the connection query, with the VDMLargeList
        ' placeholder replaced by that name. Results are appended to the existing arrays, which
        ' are not cleared here.
        For i = 0 To VDMLargeListArray.Count - 1 'iterate through the list of VDMLargeLists

            VDMLargeListSearchStringArray.Add(Replace(Con.Query, "VDMLargeList", VDMLargeListArray(i)))
            ' A summary query is built only when a summary string exists and at least one
            ' client-side grouped field is set.
            If SearchStringSummary <> "" And VDMCSGroupedFieldsName.Count > 0 Then
                VDMLargeListSearchSummaryStringArray.Add(Replace(SearchStringSummary, "VDMLargeList", VDMLargeListArray(i)))
            End If
        Next
    End Sub

    Private Sub InsertMasterDeskListMenuItem_Click(sender As Object, e As EventArgs) Handles InsertMasterDeskListMenuItem.ItemClick
        OpenFileDialog1.Filter = "Save List (*.*)|*.*"
        ' ListsDirectory is joined directly to "VDMLists\", so it needs a trailing path separator.
        ' Cancelling the dialog leaves VDMList unchanged.
        OpenFileDialog1.InitialDirectory = VDMSettings.ListsDirectory & "VDMLists\"
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            VDMList = OpenFileDialog1.FileName
        End If
    End Sub

    Private Sub LnkSQLstatementForSummary_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        ' ExecuteQuery is cleared before SearchData runs, and SearchStringSummary is read only
        ' after SearchData returns. ExecuteQuery is not set back here.
        ExecuteQuery = False
        SearchData()
        txtSQLAdvancedDetails.Text = SearchStringSummary
    End Sub


    Private Sub RecentToolStripMenuItem_ListItemClick(sender As Object, e As DevExpress.XtraBars.ListItemClickEventArgs) Handles RecentToolStripMenuItem.ListItemClick
        ' Opening a recent view requires at least one connection. It is also blocked while
        ' Finished Reports or Visualize is visible.
        If AppConnections.Connections.Count = 0 Then
            XtraMessageBox.Show("Please select a connection before opening a view.")
            Return
        End If
        If FinishedReporting.Visible = True Then
            XtraMessageBox.Show("Please save your changes in Finished Reports and close Finished Reports before selecting a new view.")
        ElseIf Visualize.Visible Then
            XtraMessageBox.Show("Please close Visualize before opening another view.")
        Else
            If ViewChangesMade Then
                Dim SaveChanges As System.Windows.Forms.DialogResult = ShowSaveChangesPrompt(False)
                Select Case SaveChanges
                    Case Windows.Forms.DialogResult.Cancel
                    ' Yes runs the save button first. Cancelling its save dialog stops the open.
                    ' Cancel at the prompt matches neither Yes nor No, so nothing further happens.
                    Case Windows.Forms.DialogResult.Yes
                        Call Me.iSave.PerformClick()
                        If SaveFileDialogCanceled = True Then Exit Sub
                End Select
                Select Case SaveChanges
                    Case Windows.Forms.DialogResult.Yes, Windows.Forms.DialogResult.No
                        ResetFormAll("report_form_reset")
                        ' e.Index selects the clicked entry in the recent list. The form is reset
                        ' before the view opens, so no data from the previous view remains.
                        CQVFileName = String.Format(RecentToolStripMenuItem.Strings.Item(e.Index))
                        OpenView(CQVFileName, False)
                End Select
            Else
                ResetFormAll("report_form_reset")
                CQVFileName = String.Format(RecentToolStripMenuItem.Strings.Item(e.Index))
                OpenView(CQVFileName, False)
            End If
        End If

    End Sub


End Class
