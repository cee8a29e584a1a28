' Turns what the user entered on the scheduler wizard's pages into query-ready parameter values,
' then finishes the job setup and manages the export folder and date-format settings. On Finish,
' the flag RequiredParameterMissing is cleared and UpdateParameterValues walks every page's
' controls. It sends each control to the date/reserved-word, text or selection-list handler, and
' each handler writes a formatted string into the matching Report parameter and can only set that
' flag, never clear it. The parameters and the combined-export order and flags are then copied
' into ASJob, and Finish is cancelled if the flag ended up set. The export-location, date-format
' and text-edit handlers write into ASJob's per-output settings and rebuild a file-name preview,
' showing a warning label when the path can't be resolved. Option Compare Text makes every = and
' Select Case string test here case-insensitive, including parameter-to-control name matching.
Option Compare Text

Imports System.Text.RegularExpressions
Imports DevExpress.Utils
Imports DevExpress.XtraCharts.Designer
Imports DevExpress.XtraEditors
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraWizard
Imports Markdig.Syntax
Imports VDM.Classes
Imports VDM.Classes.GlobalVars
Imports VDM.Classes.ReservedWords
Imports VDM.Classes.ReservedWords.GroupInterval
Imports VDM.Classes.ReservedWords.RangeStart

Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    'VDM 3.9 Added new private method to call for each control to set the parameter if the control is a GroupControl
    Private Sub SetGroupControlParameterValue(contrl As Control)

        ' Finds the first parameter whose name, with every "?" removed, equals the group control's
        ' name, and builds its value from the items of the child ListBoxControl named
        ' "SelectedList". Each item keeps only the text before "  -  ", so "42  -  Widget"
        ' contributes "42". With a String parameter whose ObjectIdentifier is a single quote,
        ' items "A  -  x" and "O'B  -  y" give "('A','O''B')", or "'A','O''B'" when the type is
        ' "IN No Parenthesis".
        For k As Integer = 0 To Report.Parameters.Count - 1
            Dim param As ViewParameter = Report.Parameters(k)
            If param.Name.Replace("?", "") = contrl.Name Then
                ' The group control is expected to contain a list box named "SelectedList"; the
                ' selected entries are read from it and not from the group itself.
                Dim SelListControl As ListBoxControl = CType(contrl.Controls("SelectedList"), ListBoxControl)
                ' The list starts with an opening parenthesis, and the closing one is only added
                ' together with the last item. So with no items the string stays as a lone "(",
                ' which the check after the loop treats as empty.
                Dim FormattedSelectedList As String = "("
                If param.Type = "IN No Parenthesis" Then
                    FormattedSelectedList = ""
                End If
                For i As Integer = 0 To SelListControl.Items.Count - 1
                    Dim SelectedItem As String = ""
                    SelectedItem = Split(SelListControl.Items(i), "  -  ")(0)
                    ' Any identifier character inside a String or DateTime item is doubled before
                    ' the item is wrapped, so the wrapping identifiers still delimit the value
                    ' correctly.
                    If param.DataType = "String" Or param.DataType = "DateTime" Then SelectedItem = Replace(SelectedItem, param.ObjectIdentifier, param.ObjectIdentifier & param.ObjectIdentifier)
                    If param.Type = "IN No Parenthesis" Then
                        ' Without parentheses, "None" and the numeric types join the raw values
                        ' with commas, while String and DateTime wrap each value in the
                        ' identifier. No comma follows the last item.
                        Select Case param.DataType
                            Case "None"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList += SelectedItem
                                Else
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ","
                                End If
                            Case "String"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier
                                Else
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier
                                Else
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ","
                                End If
                            Case Else '"Decimal", "Numeric", "Integer", "Currency"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList += SelectedItem
                                Else
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ","
                                End If
                        End Select
                    Else
                        ' This block mirrors the one above, but the last item also closes the
                        ' parenthesis opened before the loop.
                        Select Case param.DataType
                            Case "None"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ")"
                                Else
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ","
                                End If
                            Case "String"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ")"
                                Else
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ")"
                                Else
                                    FormattedSelectedList = FormattedSelectedList & param.ObjectIdentifier & SelectedItem & param.ObjectIdentifier & ","
                                End If
                            Case Else    '"Decimal", "Numeric", "Integer", "Currency"
                                If i = SelListControl.Items.Count - 1 Then
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ")"
                                Else
                                    FormattedSelectedList = FormattedSelectedList & SelectedItem & ","
                                End If
                        End Select
                    End If
                Next
                ' An empty selection leaves either "(" or "", depending on the type, and in both
                ' cases the default query value is used instead.
                If FormattedSelectedList = "(" Or FormattedSelectedList = "" Then
                    param.Value = param.DefaultQueryValue
                Else
                    param.Value = FormattedSelectedList
                End If
                ' A required list left empty, with no default query value to take its place, sets the flag.
                If param.Required = True AndAlso (param.Value = "(" Or param.Value = "") Then
                    RequiredParameterMissing = True
                End If
                ' Only the first parameter with a matching name is updated; any later parameter
                ' with the same name is left as it was.
                Exit For
            End If
        Next
    End Sub

    Private Sub UpdateParameterValues()
        ' Only pages that are WizardPage instances are scanned, and only the direct children of
        ' the container returned by GetScrollableControl, so controls nested deeper are not
        ' visited.
        For i As Integer = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(i) Is WizardPage Then
                Dim Page As WizardPage = CType(WizardControl1.Pages(i), WizardPage)
                For Each ctrl As Control In GetScrollableControl(Page).Controls
                    ' A panel whose Tag holds a ViewParameter is a date/reserved-word editor. In
                    ' DevExpress, DateEdit and MemoEdit both derive from TextEdit, so plain date
                    ' editors fall into the text branch, which handles DateEdit on its own.
                    If TypeOf ctrl Is PanelControl AndAlso TypeOf ctrl.Tag Is ViewParameter Then
                        SetDateReservedParameterValue(CType(ctrl, PanelControl))
                    ElseIf TypeOf ctrl Is TextEdit Or TypeOf ctrl Is MemoEdit Then
                        SetTextEditParameterValue(ctrl)
                    End If

                    'VDM 3.9 Added this line to call the method above for each control if it is a GroupControl.
                    If TypeOf ctrl Is GroupControl Then SetGroupControlParameterValue(ctrl)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one takes its parameter from the panel's Tag rather than
    ''' matching it by name. If the Tag is not a ViewParameter, or the "DateValue" or
    ''' "ReservedWordValue" child is missing, it returns without changing the value or running the
    ''' required check.
    ''' </summary>
    Private Sub SetDateReservedParameterValue(panel As PanelControl)
        Dim param As ViewParameter = TryCast(panel.Tag, ViewParameter)
        If param Is Nothing Then
            Exit Sub
        End If

        Dim dateValueEdit As DateEdit = TryCast(panel.Controls("DateValue"), DateEdit)
        Dim reservedWordComboBoxEdit As ComboBoxEdit = TryCast(panel.Controls("ReservedWordValue"), ComboBoxEdit)
        If dateValueEdit Is Nothing OrElse reservedWordComboBoxEdit Is Nothing Then
            Exit Sub
        End If

        ' The panel is in reserved-word mode when its AccessibleDescription equals
        ' ReservedWordValueMode, ignoring case, or when the reserved-word combo box is visible. In
        ' that mode the date editor is ignored completely.
        Dim isReservedValueMode As Boolean = String.Equals(panel.AccessibleDescription, ReservedWordValueMode, StringComparison.OrdinalIgnoreCase)
        Dim reservedWord As Boolean = isReservedValueMode OrElse reservedWordComboBoxEdit.Visible

        ' Reserved word has a value
        Dim strDateTime As String = ""
        If reservedWord Then
            ' The combo's EditValue is preferred, and its typed Text is used only when EditValue
            ' gives an empty string.
            strDateTime = Convert.ToString(reservedWordComboBoxEdit.EditValue).Trim
            If strDateTime = "" Then
                strDateTime = reservedWordComboBoxEdit.Text.Trim
            End If
            ' Leading and trailing quote and hash characters are stripped, so "#Today#" is stored
            ' as "Today".
            strDateTime = strDateTime.Trim("'"c, "#"c)

            ' A detected placeholder only triggers a warning on the combo box; the value is still
            ' stored below.
            If HasDateReservedWordPlaceholder(strDateTime) Then
                SetDateReservedPlaceholderWarning(reservedWordComboBoxEdit)
            End If

            ' User has entered a value
        ElseIf dateValueEdit.EditValue IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Convert.ToString(dateValueEdit.EditValue)) Then
            ' A real Date value is formatted according to the parameter's picker type. Text is
            ' first passed through ProcessReservedWord, then reformatted if it parses as a date,
            ' and otherwise kept exactly as returned.
            If TypeOf dateValueEdit.EditValue Is Date Then
                strDateTime = SetStringFormat(param, DirectCast(dateValueEdit.EditValue, Date))
            Else
                Dim parsedDateTime As Date
                Dim processedDateTime As String = Convert.ToString(ProcessReservedWord(Convert.ToString(dateValueEdit.EditValue)))
                If Date.TryParse(processedDateTime, parsedDateTime) Then
                    strDateTime = SetStringFormat(param, parsedDateTime)
                Else
                    strDateTime = processedDateTime
                End If
            End If
        End If

        ' Reserved-word values, and anything IsDateReservedWordValue accepts, are stored unquoted.
        ' Only other non-empty String or DateTime values are wrapped in the identifier, with
        ' embedded identifiers doubled: O'B becomes 'O''B' when the identifier is a single quote.
        If reservedWord Then
            param.Value = strDateTime
        ElseIf strDateTime <> "" AndAlso IsDateReservedWordValue(strDateTime) Then
            param.Value = strDateTime
        ElseIf strDateTime <> "" Then
            Select Case param.DataType
                Case "String", "DateTime"
                    param.Value = param.ObjectIdentifier & Replace(strDateTime, param.ObjectIdentifier, param.ObjectIdentifier & param.ObjectIdentifier) & param.ObjectIdentifier
                Case Else
                    param.Value = strDateTime
            End Select
        Else
            param.Value = ""
        End If

        ' Apply default value if needed
        If reservedWord = False AndAlso (param.Value = "" Or param.Value = param.ObjectIdentifier & param.ObjectIdentifier) AndAlso param.DefaultQueryValue <> "" Then
            param.Value = param.DefaultQueryValue
        End If

        ' The required check runs after the default is applied, so a parameter with a non-empty
        ' default never sets the flag here.
        If param.Required = True AndAlso (param.Value = "" Or param.Value = param.ObjectIdentifier & param.ObjectIdentifier) Then
            RequiredParameterMissing = True
        End If
    End Sub

    Private Function SetStringFormat(parameter As ViewParameter, Value As Date) As String
        Dim strDateTime As String

        ' DateValueMode formats the date part only, "Date and Time" joins the two format strings
        ' with a space, and "Time" uses only the time format. Any other picker type falls back to
        ' the default ToString of the current culture.
        Select Case parameter.DateTimePickerType
            Case DateValueMode
                strDateTime = Value.ToString(parameter.DateFormat)
            Case "Date and Time"
                strDateTime = Value.ToString(parameter.DateFormat & " " & parameter.TimeFormat)
            Case "Time"
                strDateTime = Value.ToString(parameter.TimeFormat)
            Case Else
                strDateTime = Value.ToString
        End Select

        Return strDateTime
    End Function

    ''' <summary>
    ''' Tries each pattern of NonRangedReservedWords, ignoring case, as a regular expression against
    ''' the input. The first pattern in list order that matches decides the result, and quote and
    ''' hash characters are removed from what NonRangeReservedWords returns. When nothing matches,
    ''' the input is returned unchanged.
    ''' </summary>
    Private Function ProcessReservedWord(Value As String) As Object
        Dim ReservedWordsClass As New GlobalVars.NonRangedReservedWords
        For i As Integer = 0 To ReservedWordsClass.ReservedWords.Count - 1
            ' Regex.Match throws ArgumentNullException for a Nothing input, so an empty DateEdit
            ' passed in from SetTextEditParameterValue ends in that method's Catch block.
            Dim ReservedWord As Match = Regex.Match(Value, ReservedWordsClass.ReservedWords(i), RegexOptions.IgnoreCase)
            If ReservedWord.Success = True Then
                Return ReservedWords.NonRangeReservedWords(ReservedWordsClass.ReservedWords(i), ReservedWord.Value, New ViewParameter, Value, False, Nothing).Replace("'", "").Replace("#", "")
            End If
        Next

        Return Value
    End Function

    ''' <summary>
    ''' Finds the parameter whose name, with "?" removed, equals the control's name, then formats
    ''' the control's content by data type. After that it may replace the value with a
    ''' variable-filter statement, applies the default query value and runs the required check. The
    ''' Try covers each iteration, so an exception while handling a parameter that doesn't match is
    ''' swallowed and the search simply moves on.
    ''' </summary>
    Private Sub SetTextEditParameterValue(contrl As Control)
        For j As Integer = 0 To Report.Parameters.Count - 1
            Dim param As ViewParameter = Report.Parameters(j)
            ' An exception for the matching parameter falls back to its default query value and
            ' the required check, then ends the loop.
            Try
                If param.Name.Replace("?", "") = contrl.Name Then
                    Select Case param.DataType
                        Case "None"
                            ' For a DateEdit, the result of ProcessReservedWord goes into
                            ' SetStringFormat, which takes a Date. A string that can't be
                            ' converted to a date throws, and the Catch then applies the default
                            ' query value.
                            If TypeOf contrl Is DateEdit Then 'Added date check
                                param.Value = SetStringFormat(param, ProcessReservedWord(CType(contrl, DateEdit).EditValue))
                            Else
                                param.Value = contrl.Text
                            End If
                        Case "String"
                            If TypeOf contrl Is DateEdit Then 'Added date check
                                param.Value = param.ObjectIdentifier & SetStringFormat(param, ProcessReservedWord(CType(contrl, DateEdit).EditValue)) & param.ObjectIdentifier
                            Else
                                ' Text for String and DateTime parameters is wrapped in the
                                ' identifier with embedded identifiers doubled, while "None" and
                                ' the other types take the text unchanged.
                                param.Value = param.ObjectIdentifier & Replace(contrl.Text, param.ObjectIdentifier, param.ObjectIdentifier & param.ObjectIdentifier) & param.ObjectIdentifier
                            End If
                        Case "DateTime"
                            If TypeOf contrl Is DateEdit Then 'Added date check
                                param.Value = param.ObjectIdentifier & SetStringFormat(param, ProcessReservedWord(CType(contrl, DateEdit).EditValue)) & param.ObjectIdentifier
                            Else
                                param.Value = param.ObjectIdentifier & Replace(contrl.Text, param.ObjectIdentifier, param.ObjectIdentifier & param.ObjectIdentifier) & param.ObjectIdentifier
                            End If
                        Case Else
                            If TypeOf contrl Is DateEdit Then 'Added date check
                                param.Value = SetStringFormat(param, ProcessReservedWord(CType(contrl, DateEdit).EditValue))
                            Else
                                param.Value = contrl.Text
                            End If
                    End Select
                    ' When the control's text equals the name of one of the report's variable
                    ' filters, the value becomes that filter's Statement. The formatted value is
                    ' kept in PreviousVariableItem first, and the first matching filter wins.
                    If param.VariableFilter Then
                        For k As Integer = 0 To Report.VariableFilters.Count - 1
                            If contrl.Text = Report.VariableFilters(k).Name Then
                                param.PreviousVariableItem = param.Value 'VDM 3.9 Added this parameter to save the previous value of param.value so that we have it later on for reversion.
                                param.Value = Report.VariableFilters(k).Statement
                                Exit For
                            End If
                        Next
                    End If
                    ' As in the date handler, an empty value or an empty quoted pair is replaced
                    ' by the default query value, but only when that default is not empty.
                    If param.Value = "" Or param.Value = param.ObjectIdentifier & param.ObjectIdentifier Then
                        If param.DefaultQueryValue <> "" Then
                            param.Value = param.DefaultQueryValue
                        End If
                    End If
                    If param.Required = True AndAlso (param.Value = "" Or param.Value = param.ObjectIdentifier & param.ObjectIdentifier) Then
                        RequiredParameterMissing = True
                    End If
                    Exit For
                End If
            Catch ex As Exception
                If param.Name.Replace("?", "") = contrl.Name Then
                    param.Value = param.DefaultQueryValue
                    If param.Required = True AndAlso (param.Value = "" Or param.Value = param.ObjectIdentifier & param.ObjectIdentifier) Then
                        RequiredParameterMissing = True
                    End If
                    Exit For
                End If
            End Try
        Next
    End Sub

    Private Sub WizardControl1_FinishClick(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick
        ' The flag must be cleared before UpdateParameterValues, because each handler can only set
        ' it to True. A cancelled Finish would otherwise keep failing after the user fixed the
        ' missing input.
        RequiredParameterMissing = False
        UpdateParameterValues()
        ' ASJob receives the parameter collection only after every control's value has been
        ' written into Report.Parameters.
        ASJob.Parameters = Report.Parameters
        ' The order list is rebuilt on each Finish in the list box's display order. Every item
        ' value is added, but only "Details", "Summary", "Pivot" and "Chart" set an output flag.
        ASJob.CombinedExport.Order = New List(Of String)
        For i As Integer = 0 To LstControls.Items.Count - 1
            ASJob.CombinedExport.Order.Add(LstControls.Items(i).Value.ToString)
            Select Case LstControls.Items(i).Value.ToString
                Case "Details"
                    ' Only the Checked state turns an output on; Unchecked and Indeterminate both
                    ' turn it off.
                    If LstControls.Items(i).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Details = True
                    Else
                        ASJob.CombinedExport.Details = False
                    End If
                Case "Summary"
                    If LstControls.Items(i).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Summary = True
                    Else
                        ASJob.CombinedExport.Summary = False
                    End If
                Case "Pivot"
                    If LstControls.Items(i).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Pivot = True
                    Else
                        ASJob.CombinedExport.Pivot = False
                    End If
                Case "Chart"
                    If LstControls.Items(i).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Chart = True
                    Else
                        ASJob.CombinedExport.Chart = False
                    End If
            End Select
        Next
        ' Cancelling keeps the wizard open, but ASJob's parameters and export flags have already
        ' been updated by this point.
        If RequiredParameterMissing Then
            e.Cancel = True
            XtraMessageBox.Show("A required parameter does not have a value.  Please enter a value for all required parameters.", "Required Parameter Missing")
        End If
    End Sub

    Private Sub BtnDetailExportLocation_Click(sender As Object, e As EventArgs) Handles BtnDetailExportLocation.Click
        ' Clearing SelectedPath first means a dismissed dialog leaves it empty, so nothing changes
        ' instead of the previous folder being applied again.
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Details.ExportLocation = ExportLoc
            ' Setting EditValue raises the text box's EditValueChanged event, and the editor's own
            ' handler can then act on the new folder as well.
            TxtDetailsExportLocation.EditValue = ExportLoc
        End If
    End Sub

    Private Sub BtnCombinedExportLocation_Click(sender As Object, e As EventArgs) Handles BtnCombinedExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.CombinedExport.ExportLocation = ExportLoc
            TxtCombinedExportLocation.EditValue = ExportLoc
        End If
    End Sub

    Private Sub BtnSummaryExportLocation_Click(sender As Object, e As EventArgs) Handles BtnSummaryExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Summary.ExportLocation = ExportLoc
            TxtSummaryExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub

    Private Sub BtnPivotExportLocation_Click(sender As Object, e As EventArgs) Handles BtnPivotExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Pivot.ExportLocation = ExportLoc
            TxtPivotExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Writing TxtChartExportLocation triggers TxtChartExportLocation_EditValueChanged, which
    ''' stores the folder in ASJob.Chart again and refreshes the chart file-name preview.
    ''' </summary>
    Private Sub BtnChartExportLocation_Click(sender As Object, e As EventArgs) Handles BtnChartExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.Chart.ExportLocation = ExportLoc
            TxtChartExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub

    Private Sub BtnFRExportLocation_Click(sender As Object, e As EventArgs) Handles BtnFRExportLocation.Click
        FBDExportLocation.SelectedPath = ""
        FBDExportLocation.ShowDialog()
        If FBDExportLocation.SelectedPath <> "" Then
            Dim ExportLoc As String = FBDExportLocation.SelectedPath.ToString
            ASJob.FinishedReport.ExportLocation = ExportLoc
            TxtFinishedReportExportLocation.EditValue = FBDExportLocation.SelectedPath
        End If
    End Sub
    Private Sub BtnDetailsDateFormat_Click(sender As Object, e As EventArgs) Handles BtnDetailsDateFormat.Click
        ' A Nothing result from PickFileDateFormat is treated as a cancelled pick and changes
        ' nothing. Any other string, even an empty one, is applied to both ASJob and the text box.
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Details.DateFormat = PickedFormat
            TxtDetailsDateFormat.EditValue = PickedFormat
        End If
    End Sub

    Private Sub BtnCombinedDateFormat_Click(sender As Object, e As EventArgs) Handles BtnCombinedDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.CombinedExport.DateFormat = PickedFormat
            TxtCombinedDateFormat.EditValue = PickedFormat
        End If
    End Sub

    Private Sub BtnSummaryDateFormat_Click(sender As Object, e As EventArgs) Handles BtnSummaryDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Summary.DateFormat = PickedFormat
            TxtSummaryDateFormat.EditValue = PickedFormat
        End If
    End Sub

    Private Sub BtnPivotDateFormat_Click(sender As Object, e As EventArgs) Handles BtnPivotDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.Pivot.DateFormat = PickedFormat
            TxtPivotDateFormat.EditValue = PickedFormat
        End If
    End Sub

    Private Sub BtnChartDateFormat_Click(sender As Object, e As EventArgs) Handles BtnChartDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ' Setting TxtChartDateFormat below fires TxtChartDateFormat_EditValueChanged, which
            ' rebuilds the chart preview with the new format.
            ASJob.Chart.DateFormat = PickedFormat
            TxtChartDateFormat.EditValue = PickedFormat
        End If
    End Sub

    Private Sub BtnFRDateFormat_Click(sender As Object, e As EventArgs) Handles BtnFRDateFormat.Click
        Dim PickedFormat As String = PickFileDateFormat()
        If PickedFormat IsNot Nothing Then
            ASJob.FinishedReport.DateFormat = PickedFormat
            TxtFinishedReportDateFormat.EditValue = PickedFormat
        End If
    End Sub
    ''' <summary>
    ''' Each edit-changed handler first hides the warning, skips DBNull values, and writes the
    ''' edited field into the chart settings. It then rebuilds the preview from all the current
    ''' chart settings, so the preview always reflects the latest file name, folder and date format
    ''' together.
    ''' </summary>
    Private Sub TxtChartDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartDateFormat.EditValueChanged
        LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartDateFormat.EditValue) Then
            ASJob.Chart.DateFormat = TxtChartDateFormat.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
            ' GetFullPath is called only for whether it throws; any exception while resolving the
            ' preview text as a path shows the invalid-characters label.
            Try
                Dim CheckPath = System.IO.Path.GetFullPath(LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the date-format handler: the folder is stored in ASJob.Chart.ExportLocation and the
    ''' same preview and path check are run again.
    ''' </summary>
    Private Sub TxtChartExportLocation_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartExportLocation.EditValueChanged
        LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartExportLocation.EditValue) Then
            ASJob.Chart.ExportLocation = TxtChartExportLocation.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
            Try
                Dim CheckPath = System.IO.Path.GetFullPath(LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The file name is stored in ASJob.Chart.FileName, and the preview and path check run the same
    ''' way as for the folder and the date format.
    ''' </summary>
    Private Sub TxtChartFileName_EditValueChanged(sender As Object, e As EventArgs) Handles TxtChartFileName.EditValueChanged
        LblInvalidCharsChart.Visible = False
        If Not IsDBNull(TxtChartFileName.EditValue) Then
            ASJob.Chart.FileName = TxtChartFileName.EditValue
            LblChartFilePreview.Text = ASJob.CreateFileName(ASJob.Chart.FileName, ASJob.Chart.ExportLocation, ASJob.Chart.AddDateBefore, ASJob.Chart.AddDateAfter, ASJob.Chart.DateFormat, "", ASJob.Chart.DateValue)
            Try
                Dim CheckPath = System.IO.Path.GetFullPath(LblChartFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsChart.Visible = True
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works like the chart date-format handler but uses the Details settings, preview label and
    ''' warning label, so the Details preview updates on its own.
    ''' </summary>
    Private Sub TxtDetailsDateFormat_EditValueChanged(sender As Object, e As EventArgs) Handles TxtDetailsDateFormat.EditValueChanged
        LblInvalidCharsDetails.Visible = False
        If Not IsDBNull(TxtDetailsDateFormat.EditValue) Then
            ASJob.Details.DateFormat = TxtDetailsDateFormat.EditValue
            LblDetailsFilePreview.Text = ASJob.CreateFileName(ASJob.Details.FileName, ASJob.Details.ExportLocation, ASJob.Details.AddDateBefore, ASJob.Details.AddDateAfter, ASJob.Details.DateFormat, "", ASJob.Details.DateValue)
            Try
                Dim CheckPath = System.IO.Path.GetFullPath(LblDetailsFilePreview.Text)
            Catch ex As Exception
                LblInvalidCharsDetails.Visible = True
            End Try
        End If
    End Sub


End Class
