' Part of the main ribbon form: it loads a saved view from a file, applies parameter values to it
' and starts the search, and it exports a DataTable to a delimited text file. It also handles
' several menu and grid events. For .VOV/.OCF files, CreateVOVView loads the view, binds the
' database and calls SetParameterFiles before VDMInitiateSearch, so the search sees the injected
' values. DvgSummaryView_MouseDown records the focused summary cell in the form-level selection
' fields below for the summary context menu to use. Option Compare Text makes the = and Select
' Case string comparisons in this file case-insensitive.
Option Compare Text

Imports System.IO

Namespace VDM
    Partial Public Class VDMMain
        Inherits DevExpress.XtraBars.Ribbon.RibbonForm

        ''' <summary>
        ''' Set together by DvgSummaryView_MouseDown from the focused summary-grid cell;
        ''' strSelectedGrid is "Summary" whenever these come from that handler.
        ''' </summary>
        Private strSelectedFieldName As String
        Private intSelectedColumnIndex As Integer
        Private strSelectedCellValue As String
        Private strSelectedGrid As String
        ''' <summary>
        ''' Cleared by LinkLabelShowSQL_LinkClicked just before the advanced SQL text is regenerated
        ''' from the criteria.
        ''' </summary>
        Private blnAdvancedSQLModified As Boolean
        Private strFilterFieldName As String

        ''' <summary>
        ''' Each ParameterFileList entry has the form name§value. Each entry is matched against the
        ''' current view's parameters, and the value is written into the first parameter with that
        ''' name. The value is shaped by the parameter's Type and DataType. Entries are handled in
        ''' list order, so if two entries share a name, the later one wins.
        ''' </summary>
        Private Sub SetParameterFiles()
            Dim currentView As ViewInfo = CurrentSubForm().FormView.ReturnView()

            If CurrentSubForm.ParameterFileList IsNot Nothing Then
                For intIndex = 0 To CurrentSubForm.ParameterFileList.Count - 1
                    ' Element 0 is the parameter name without its @ prefix. Element 1 is the raw
                    ' value to assign.
                    Dim strParameter() As String = Split(CurrentSubForm.ParameterFileList(intIndex), "§")
                    For i As Integer = 0 To currentView.Parameters.Count - 1
                        Dim cParam As ViewParameter = currentView.Parameters(i)
                        ' Every @ is stripped before comparing, and the comparison ignores case.
                        ' For example, the view parameter "@Region" matches the entry
                        ' "region§North".
                        If cParam.Name.Replace("@", "") = strParameter(0) Then
                            Select Case cParam.Type
                                Case "ViewParameter"
                                    Select Case cParam.DataType
                                        Case "Unicode String"
                                            cParam.Value = strParameter(1)
                                        Case "Number"
                                            ' With an identifier, any copies of it already in the
                                            ' value are removed, then the value is wrapped once.
                                            ' For example, identifier ' and value '42 become '42'.
                                            If cParam.ObjectIdentifier <> "" Then
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1).Replace(cParam.ObjectIdentifier, "") & cParam.ObjectIdentifier
                                            Else
                                                ' Reached only when ObjectIdentifier is empty, so
                                                ' the value is stored unchanged.
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1) & cParam.ObjectIdentifier
                                            End If
                                        Case "Auto Enum"
                                            If cParam.ObjectIdentifier <> "" Then
                                                cParam.Value = cParam.ObjectIdentifier + strParameter(1).Replace(cParam.ObjectIdentifier, "") & cParam.ObjectIdentifier
                                            Else
                                                cParam.Value = cParam.ObjectIdentifier + strParameter(1) & cParam.ObjectIdentifier
                                            End If
                                        Case Else
                                            cParam.Value = strParameter(1)
                                    End Select
                                Case "PageParameter"
                                    Select Case cParam.DataType
                                        Case "Unicode String"
                                            cParam.Value = strParameter(1)
                                        Case "Number"
                                            If cParam.ObjectIdentifier <> "" Then
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1).Replace(cParam.ObjectIdentifier, "") & cParam.ObjectIdentifier
                                            Else
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1) & cParam.ObjectIdentifier
                                            End If
                                        Case "Auto Enum"
                                            If cParam.ObjectIdentifier <> "" Then
                                                cParam.Value = cParam.ObjectIdentifier + strParameter(1).Replace(cParam.ObjectIdentifier, "") & cParam.ObjectIdentifier
                                            Else
                                                cParam.Value = cParam.ObjectIdentifier + strParameter(1) & cParam.ObjectIdentifier
                                            End If
                                        Case Else
                                            cParam.Value = strParameter(1)
                                    End Select
                                Case "Page"
                                    Select Case cParam.DataType
                                        Case "Unicode String"
                                            cParam.Value = strParameter(1)
                                        Case "Number"
                                            If cParam.ObjectIdentifier <> "" Then
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1).Replace(cParam.ObjectIdentifier, "") & cParam.ObjectIdentifier
                                            Else
                                                cParam.Value = cParam.ObjectIdentifier & strParameter(1) & cParam.ObjectIdentifier
                                            End If
                                        Case "Auto Enum"
                                            If cParam.ObjectIdentifier <> "" Then
                                                ' For Page parameters, "Auto Enum" values are parsed
                                                ' as dates using the current culture. A value that
                                                ' cannot be converted throws here and aborts the
                                                ' remaining entries.
                                                Dim thisDate As Date = CType(strParameter(1).Replace(cParam.ObjectIdentifier, ""), Date)
                                                ' With NLSDates on, the date is written in invariant
                                                ' month/day/year 24-hour form, so the text is the
                                                ' same whatever the machine culture.
                                                If voov.NLSDates Then
                                                    cParam.Value = cParam.ObjectIdentifier & thisDate.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & cParam.ObjectIdentifier
                                                Else
                                                    ' Without NLSDates, the date is converted with the
                                                    ' current culture's default format.
                                                    cParam.Value = cParam.ObjectIdentifier & CType(thisDate, String) & cParam.ObjectIdentifier
                                                End If
                                            Else
                                                Dim thisDate As Date = CType(strParameter(1), Date)
                                                If voov.NLSDates Then
                                                    cParam.Value = cParam.ObjectIdentifier & thisDate.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & cParam.ObjectIdentifier
                                                Else
                                                    cParam.Value = cParam.ObjectIdentifier & CType(thisDate, String) & cParam.ObjectIdentifier
                                                End If
                                            End If
                                        Case Else
                                            cParam.Value = strParameter(1)
                                    End Select
                                ' Enumeration parameters take the raw value whatever their
                                ' DataType. A Type not listed here leaves Value untouched, but the
                                ' match still ends the search below.
                                Case "Enumeration"
                                    cParam.Value = strParameter(1)
                            End Select
                            ' Only the first parameter with a matching name receives the value.
                            Exit For
                        End If
                    Next
                Next
            End If
        End Sub

        ''' <summary>
        ''' Chooses the loader from FFile's extension, ignoring case. .VOV/.OCF load into
        ''' FormView.View, from XML when IsVoV is already set and otherwise from JSON. They then get
        ''' the database binding and parameter injection. .VOW/.VOX load into FormView.VoV and mark
        ''' the form as a VoW. Any other extension does nothing.
        ''' </summary>
        Private Sub CreateVOVView()
            If FFile.ToUpper.EndsWith(".VOV") Or FFile.ToUpper.EndsWith(".OCF") Then
                If CurrentSubForm().FormView.IsVoV = True Then

                    CurrentSubForm().FormView.View = SetViewFromXML(FFile)
                    SetCurrentView(CurrentSubForm().FormView.View, False)

                Else
                    CurrentSubForm().FormView.View = ViewFromJSON(FFile, False, False, Nothing)
                End If
                ' Binding the view to the currently selected connection happens before the search
                ' starts.
                SetDatabase(CurrentDB().ReturnConnection(CurrentDB().SelectedConnection), False)
                Text = GetFormText(FFile)
                CurrentSubForm().FormOpened = True
                CurrentSubForm().FormModified = False
                ' A fresh empty table discards detail data saved from any previously loaded view.
                CurrentSubForm().FormView.View.SavedDetailData = New DataTable
                ' Parameters must be applied after the view object exists and before
                ' VDMInitiateSearch, or the search would run with the file's stored values.
                SetParameterFiles()
                VDMInitiateSearch()
            ElseIf FFile.ToUpper.EndsWith(".VOW") Or FFile.ToUpper.EndsWith(".VOX") Then
                Text = GetFormText(FFile)
                CurrentSubForm.IsVoW = True
                CurrentSubForm.VoWName = FFile
                CurrentSubForm.FormView.VoV = ViewFromJSON(FFile, False, False, Nothing)
                CurrentSubForm.FormView.IsVoV = True
                CurrentSubForm.FormModified = False
                CurrentSubForm.FormView.VoV.SavedDetailData = New DataTable
                VDMInitiateSearch()
            End If

        End Sub

        ''' <summary>
        ''' Releases a COM wrapper and then forces a garbage collection in Finally, whether or not
        ''' the release succeeded. Any release error is swallowed. Setting obj to Nothing clears
        ''' only this ByVal copy, not the caller's variable.
        ''' </summary>
        Private Sub ReleaseObject(ByVal obj As Object)
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                obj = Nothing
            Catch ex As Exception
                obj = Nothing
            Finally
                GC.Collect()
            End Try
        End Sub

#Region "Exporting and Importing"

#Region "Export Delimited"
        ''' <summary>
        ''' Writes every row of a DataTable to a delimited text file, with an optional header row of
        ''' column names. Fields are not quoted: the delimiter is deleted from every header and
        ''' value instead. For example, with "," the value 1,200 is written as 1200.
        ''' </summary>
        Sub SubExportDGVToCSV(ByVal strExportFileName As String, ByVal DataGridView As DataTable, ByVal blnWriteColumnHeaderNames As Boolean, Optional ByVal strDelimiterType As String = ",")
            Dim ioOutPutFile As StreamWriter = Nothing
            Try
                ' CreateText overwrites any existing file at this path.
                ioOutPutFile = File.CreateText(strExportFileName)
                Dim strDelimiter As String = strDelimiterType
                Dim intLastColumn As Integer = DataGridView.Columns.Count - 1
                Dim strLineValues As String = ""

                If blnWriteColumnHeaderNames Then
                    For i As Integer = 0 To intLastColumn
                        strLineValues += Replace(DataGridView.Columns(i).ColumnName, strDelimiter, "") & IIf(i < intLastColumn, strDelimiter, "")
                    Next

                    ioOutPutFile.WriteLine(strLineValues)
                End If

                For i As Integer = 0 To DataGridView.Rows.Count - 1
                    strLineValues = ""

                    For j As Integer = 0 To intLastColumn
                        ' DBNull values become empty fields, because their ToString is empty. The
                        ' delimiter is added only between columns, never after the last.
                        strLineValues += (Replace(DataGridView.Rows(i)(j).ToString(), strDelimiter, "")) & IIf(j < intLastColumn, strDelimiter, "")
                    Next

                    ioOutPutFile.WriteLine(strLineValues)
                Next

                ' The writer is closed here on success. The Catch block closes it on failure.
                ioOutPutFile.Close()

            Catch ex As Exception
                ' Failures are logged under code 904 against the current view rather than
                ' re-thrown, so the caller gets no signal that the export failed.
                commandeventargs.LogException(voov.LogFile, CurrentSubForm().FormView.View.ViewName, ControlChars.CrLf & "Error exporting the data: " & ex.Message, False, "The data could not be exported.", "SubExportDGVToCSV", 904, CurrentDB().ReturnConnection(CurrentDB().SelectedConnection))
                If ioOutPutFile IsNot Nothing Then
                    Try
                        ioOutPutFile.Close()
                    Catch
                    End Try
                End If
            End Try
        End Sub
#End Region

#End Region

        ''' <summary>
        ''' Client-side grouping and the summary-only view exclude each other. Switching grouping on
        ''' also turns summary-only off and unchecks its menu item. Switching grouping off does not
        ''' restore summary-only.
        ''' </summary>
        Private Sub chkClientSideGrouping_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles chkClientSideGrouping.ItemClick
            If chkClientSideGrouping.Checked Then
                CurrentSubForm().FormView.View.CSGrouping = True
                tssClientSideGrouping.Caption = "Client Side Grouping: On"
                CurrentSubForm().FormView.View.SummaryOnlyView = False
                SummaryOnlyViewToolStripMenuItem.Checked = False
            Else
                CurrentSubForm().FormView.View.CSGrouping = False
                tssClientSideGrouping.Caption = "Client Side Grouping: Off"
            End If
        End Sub

        ''' <summary>
        ''' Builds one query per schema name by substituting {SCHEMA}. For example, two schemas A
        ''' and B with "select * from {SCHEMA}.t" add two entries. Advanced queries are added in
        ''' step only when advanced SQL exists and criteria are defined, so the two lists line up
        ''' only in that case.
        ''' </summary>
        Private Sub AddSchemaQueries(ByVal schema As ConnectionSchema)
            For intIndex As Integer = 0 To SchemaNames.Count - 1
                Dim intAdded As Integer = SchemaQueries.Add(Replace(schema.Query, "{SCHEMA}", CStr(SchemaNames(intIndex))))
                If AdvancedSQL <> "" And AdvancedSearchCriteria.Count > 0 Then
                    AdvancedSchemaQueries.Add(Replace(AdvancedSQL, "{SCHEMA}", CStr(SchemaNames(intIndex))))
                End If
            Next
        End Sub

        ''' <summary>
        ''' ListFileName is taken from the dialog whatever the result. Because FileName is cleared
        ''' first, cancelling leaves it empty.
        ''' </summary>
        Private Sub InsertMasterDeskListMenuItem_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles InsertMasterDeskListMenuItem.ItemClick
            OpenFileDialog1.Filter = "List Files (*.txt)|*.txt|All Files (*.*)|*.*"
            OpenFileDialog1.InitialDirectory = voov.ListsDirectory & "\"
            OpenFileDialog1.FileName = ""
            Dim dlgResult As DialogResult = OpenFileDialog1.ShowDialog()
            ListFileName = OpenFileDialog1.FileName
        End Sub

        ''' <summary>
        ''' Regenerates AdvancedSQL from the current criteria and shows it, marking the SQL text as
        ''' unmodified.
        ''' </summary>
        Private Sub LinkLabelShowSQL_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
            blnAdvancedSQLModified = False
            BuildAdvancedSearchSQL()
            txtSQLAdvancedDetails.Text = AdvancedSQL
        End Sub

        ''' <summary>
        ''' Opens a recently used view. It refuses when no connections exist or a report or
        ''' visualization window is open. If the current view has unsaved changes, it first asks
        ''' Yes/No/Cancel. Every path that opens a view closes the current one first, then sets
        ''' FFile and bumps the recent-open usage count. Cancel leaves everything as it was.
        ''' </summary>
        Private Sub RecentToolStripMenuItem_ListItemClick(ByVal sender As Object, ByVal e As DevExpress.XtraBars.ListItemClickEventArgs) Handles RecentToolStripMenuItem.ListItemClick
            If CurrentDB().Connections.Count = 0 Then
                Dim dlgResult As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("There are no database connections defined.")
            Else
                If My.Forms.FinishedReporting.Visible Then
                    DevExpress.XtraEditors.XtraMessageBox.Show("Please close the report before opening another view.")
                ElseIf My.Forms.Visualize.Visible Then
                    Dim dlgResult As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show("Please close the visualization before opening another view.")
                Else
                    If ViewModified Then
                        Dim frmSave As New VDMYesNoCancel
                        If FFile = "" Then
                            frmSave.LabelControl1.Text = "Do you want to save the current view?"
                        Else
                            frmSave.LabelControl1.Text = "Do you want to save changes to " & Path.GetFileName(FFile) & "?"
                        End If
                        frmSave.YesNoType = "YesNoCancel"
                        Dim dlgSave As DialogResult = frmSave.ShowDialog()
                        Dim strResponse As String = frmSave.Response
                        Select Case strResponse
                            Case "Yes"
                                ' Saving goes through the Save button's click handler, and
                                ' SaveCancelled reports whether the user abandoned that save. Only
                                ' a completed save goes on to open the recent view.
                                iSave.PerformClick()
                                If Not SaveCancelled Then
                                    CloseCurrentView()
                                    ' The chosen list entry becomes the new FFile, which OpenView
                                    ' then loads.
                                    FFile = String.Format(RecentToolStripMenuItem.Strings(e.Index))
                                    OpenView(FFile, False)
                                    CurrentUsage.ViewsOpenedRecent += 1
                                End If
                            Case "No"
                                CloseCurrentView()
                                FFile = String.Format(RecentToolStripMenuItem.Strings(e.Index))
                                OpenView(FFile, False)
                                CurrentUsage.ViewsOpenedRecent += 1
                            Case "Cancel"
                        End Select
                    Else
                        CloseCurrentView()
                        FFile = String.Format(RecentToolStripMenuItem.Strings(e.Index))
                        OpenView(FFile, False)
                        CurrentUsage.ViewsOpenedRecent += 1
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Records the focused summary-grid cell, not necessarily the one under the pointer, into
        ''' the selection fields. A DBNull cell is stored as Nothing. On a right-click inside a data
        ''' row, it shows the summary context menu unless SuppressSummaryMenu is set.
        ''' </summary>
        Private Sub DvgSummaryView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            Try
                Dim intRowHandle As Integer = DvgSummaryView.FocusedRowHandle
                Dim intColumnIndex As Integer = DvgSummaryView.FocusedColumn.AbsoluteIndex
                strSelectedGrid = "Summary"
                intSelectedColumnIndex = intColumnIndex
                If DvgSummaryView.GetRowCellValue(intRowHandle, DvgSummaryView.Columns(intColumnIndex)) Is DBNull.Value Then
                    strSelectedCellValue = Nothing
                Else
                    strSelectedCellValue = CStr(DvgSummaryView.GetRowCellValue(intRowHandle, DvgSummaryView.Columns(intColumnIndex)))
                End If
                strSelectedFieldName = DvgSummaryView.Columns(intColumnIndex).FieldName
                strFilterFieldName = DvgSummaryView.Columns(intColumnIndex).FieldName
                If e.Button = MouseButtons.Right Then
                    ' Hit-testing uses the click coordinates only to decide whether the menu
                    ' should appear. The selection fields above still come from focus.
                    Dim hitInfo As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = DirectCast(DvgSummaryView.CalcHitInfo(New Point(e.X, e.Y)), DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo)
                    If hitInfo.InRow Then
                        If SuppressSummaryMenu Then
                        Else
                            ContextMenuStripDVGSummary.ShowPopup(Control.MousePosition)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure, such as having no focused column, is logged under code 3052 and is
                ' not shown to the user, since the message argument is empty.
                commandeventargs.LogException(voov.LogFile, CurrentSubForm().FormView.View.ViewName, "Error in the summary grid: " & ex.Message, False, "", "DvgSummaryView_MouseDown", 3052, CurrentDB().ReturnConnection(CurrentDB().SelectedConnection))
            End Try
        End Sub

    End Class
End Namespace
