' Builds the input controls for one report parameter on a wizard page. CreateParameter picks an
' editor layout from the parameter's Type, places it in the page's scrollable area below
' everything placed before it, and fills it with the stored value, a variable-filter choice or a
' default. For dynamic parameters it rewrites the parameter's query through the reserved-word
' patterns and UpdateParameterQuery, runs it on a connection from AppConnections, and loads the
' rows into a combo list, a text value or a grid. Layout state lives in the page's WizardPageInfo,
' whose ControlsAdded is the running bottom edge, so the parameters of one page must be created in
' display order. Option Compare Text makes every string = comparison and every string Select Case
' below case-insensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Threading

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraWizard

Imports VDMDocument
Imports VDMExtensibility
Imports VDMPDFSecurity

Partial Public Class SchedulerWizard
    Inherits XtraForm

    ''' <summary>
    ''' Adds the editor for one parameter to the given wizard page, chosen by Parameter.Type. A Type
    ''' that matches no branch adds nothing and leaves the page's layout state unchanged. Each
    ''' branch places its controls below the bottom edge stored in the page's WizardPageInfo, then
    ''' moves that edge to its own bottom. Besides the page, a call can change FirstControl and
    ''' FirstDynamic, the connection selected in AppConnections (Value type inside a VoV run), and
    ''' Parameter.Value itself (IN and date types).
    ''' </summary>
    Private Sub CreateParameter(ByVal Parameter As ViewParameter, ByVal ParameterPage As WizardPage)

        Dim FirstControlAdded As Boolean = True

        ' Type strings compare case-insensitively under Option Compare Text, so "combobox" or "in"
        ' select the same branches as the capitalised forms.
        Select Case Parameter.Type

            Case "Combobox"

                ' Combobox: a label above a ComboBoxEdit. Its items come either from the first
                ' column of the dynamic query's rows or from ValueList. The edit value is assigned
                ' before the items are filled.
                Dim ParameterComboBox As New ComboBoxEdit
                Dim ParameterLabel As New LabelControl

                'Added to auto-size the height of the control.
                ParameterLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
                ' GetFontSizeDelta scales the label font by heightscale. UseFont must be True, or
                ' the appearance ignores the font change. The same pair of lines appears in every
                ' branch that has a label.
                ParameterLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
                ParameterLabel.Appearance.Options.UseFont = True

                ' PageInfo is per-page layout state. Its ControlsAdded holds the bottom Y, in
                ' pixels, of the last control placed on this page; 0 or less is treated as
                ' "nothing placed yet".
                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
                Dim ScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                'Add Objects to page
                ScrollableControl.Controls.Add(ParameterComboBox)
                ScrollableControl.Controls.Add(ParameterLabel)

                ' Every "?" is stripped from the parameter name, here for the control's Name and
                ' below for the label fallback. For example, "?Region?" becomes "Region".
                ParameterComboBox.Name = Parameter.Name.Replace("?", "")
                ' Editor and label take 80% of the scroll area's client width, and the X below
                ' centres them. With a 500 px client width the width is 500 - 100 = 400 and X =
                ' 250 - 200 = 50.
                ParameterComboBox.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)
                ParameterLabel.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)

                ' The label goes 5 * heightscale and the editor 20 * heightscale below the
                ' previous bottom edge, plus another 5 * heightscale gap when something is already
                ' on the page. With heightscale 1 and a previous bottom of 40, the label Y is 50
                ' and the combo Y is 65. On an empty page they are 5 and 20.
                If PageInfo.ControlsAdded > 0 Then
                    ParameterComboBox.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterComboBox.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterComboBox.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    ParameterComboBox.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterComboBox.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded)
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterComboBox.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded)
                    ' Only the editor of a page's first parameter goes into FirstControl.
                    ' Parameters placed later on the same page are not recorded.
                    FirstControl.Add(ParameterComboBox)
                End If

                'Set Value
                If Parameter.Value = "" And Parameter.VariableFilter = False Then

                    ' With a dynamic default, only the first value returned by
                    ' ProcessDefaultValueQuery is used. An empty result leaves the box blank.
                    If Parameter.DynamicDefaultValue Then
                        Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If ComboboxValues.Count > 0 Then
                            ParameterComboBox.EditValue = ComboboxValues(0)
                        End If
                    Else
                        ParameterComboBox.EditValue = Parameter.DefaultValue
                    End If

                ElseIf Parameter.VariableFilter Then

                    ' If no variable was picked before, the stored Value (the statement) is
                    ' compared with each variable filter's Statement, and the matching filter's
                    ' Name is shown. The loop does not stop at a match, so the last matching
                    ' filter wins. No match leaves the box empty.
                    If Parameter.PreviousVariableItem = "" Then

                        'Get Variable Filter Entries
                        For Z = 0 To Report.VariableFilters.Count - 1
                            If Parameter.Value = Report.VariableFilters(Z).Statement Then
                                ParameterComboBox.EditValue = Report.VariableFilters(Z).Name
                            End If
                        Next

                    Else
                        ParameterComboBox.EditValue = Parameter.PreviousVariableItem
                    End If

                Else

                    ' For String and DateTime data, every occurrence of ObjectIdentifier is
                    ' removed so the editor shows the bare value. For example, identifier ' and
                    ' Value 'ABC' display as ABC. None and every other data type show Value
                    ' exactly as stored.
                    Select Case Parameter.DataType

                        Case "None"
                            ParameterComboBox.EditValue = Parameter.Value

                        Case "String"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterComboBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterComboBox.EditValue = Parameter.Value
                            End If

                        Case "DateTime"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterComboBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterComboBox.EditValue = Parameter.Value
                            End If

                        Case Else
                            ParameterComboBox.EditValue = Parameter.Value

                    End Select

                End If

                ' A non-empty Description replaces the cleaned name as the caption, and a leading
                ' "*" marks a required parameter. A required parameter named "?Region" with no
                ' description is captioned "*Region".
                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterLabel.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Description
                    Else
                        ParameterLabel.Text = Parameter.Description
                    End If
                End If

                ' Dynamic parameters fill the list by running Parameter.DynamicQuery. Any
                ' exception in this block is logged as a warning. The combo then keeps the value
                ' set above and whatever items were added before the failure. The progress overlay
                ' is closed in Finally on every path.
                Select Case Parameter.Dynamic
                    Case True

                        Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                        Try

                            SplashScreenHandler = ShowProgressPanel()

                            ' The query starts out on the selected connection.
                            ' ResolveDynamicQueryConnection's result replaces it, and that result
                            ' is the connection used for substitution, execution and the fallback
                            ' Result below.
                            Dim CurrentConnection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

                            Dim Query As String = Parameter.DynamicQuery
                            CurrentConnection = ResolveDynamicQueryConnection(CurrentConnection, Query)

                            'Update Parameters in Query
                            Dim GlobalReservedWordsClass As New NonRangedReservedWords

                            For G = 0 To GlobalReservedWordsClass.ReservedWords.Count - 1
                                ' A failed Regex.Match returns the shared Match.Empty instance,
                                ' which is what this reference test relies on to stop the loop.
                                Do While Regex.Match(Query, GlobalReservedWordsClass.ReservedWords(G), RegexOptions.IgnoreCase) IsNot Match.Empty
                                    Dim RegExPattern As String = GlobalReservedWordsClass.ReservedWords(G)
                                    Dim RegExMatch As Match = Regex.Match(Query, RegExPattern, RegexOptions.IgnoreCase)

                                    If RegExMatch.Success = True Then

                                        Query = ReservedWords.NonRangeReservedWords(GlobalReservedWordsClass.ReservedWords(G), RegExMatch.Value, Parameter, Query, True, CurrentConnection)

                                    End If
                                Loop
                            Next

                            ' UpdateParameterQuery is the last rewrite, and its output is the
                            ' exact text passed to FillDetail and to PrepareValues.
                            Query = UpdateParameterQuery(Query, CurrentConnection)

                            Dim tempDataTable As New DataTable

                            ' The delayed path applies only when QueryDelay is positive and
                            ' FirstDynamic is already set. The thread sleeps QueryDelay seconds (2
                            ' gives 2000 ms), which blocks the calling thread. A closed connection
                            ' is then reopened and entered in ConnectionsInSearch.
                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(CurrentConnection.ConnectionName) Then
                                    AppConnections.ReOpenConnection(CurrentConnection.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(CurrentConnection)
                                End If
                                ' Closing the connection and removing it from ConnectionsInSearch
                                ' sit in Finally, so a failed fill still releases them before the
                                ' exception reaches the outer Catch. The "removed" log line after
                                ' this block is written only when the fill succeeds.
                                Try
                                    CurrentConnection.FillDetail(tempDataTable, Query)
                                Finally
                                    CurrentConnection.DConnection.Connection.Close()
                                    AppConnections.ConnectionsInSearch.Remove(CurrentConnection)
                                End Try

                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & CurrentConnection.ConnectionName, False, "", "Info", 27893, CurrentConnection, Nothing)

                            Else
                                ' Without a delay, the query runs on the connection as it is, and
                                ' this branch neither reopens nor closes it.
                                CurrentConnection.FillDetail(tempDataTable, Query)

                            End If

                            ' If the fill leaves tempDataTable with no columns, the connection's
                            ' Result is used instead. Copy gives a separate table with the same
                            ' schema and rows, so later changes to Result do not reach it.
                            If tempDataTable.Columns.Count = 0 Then
                                tempDataTable = CurrentConnection.Result.Copy
                            End If

                            ' Set after every dynamic query. Once any dynamic parameter in this
                            ' form has run, later ones take the delayed path above whenever
                            ' QueryDelay is positive.
                            FirstDynamic = True

                            ' PrepareValues receives the executed query along with the table, and
                            ' its return value replaces the table. Only column 0 of each row
                            ' becomes an item, in row order, appended to the new combo's empty
                            ' list.
                            tempDataTable = DynamicParameterQueryMetadata.PrepareValues(tempDataTable, Query)

                            For Each dt As DataRow In tempDataTable.Rows
                                ParameterComboBox.Properties.Items.Add(dt(0).ToString)
                            Next

                        Catch ex As Exception

                            WriteLog(ProcessID, RunInfo.View.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28993, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                        Finally
                            CloseProgressPanel(SplashScreenHandler)
                        End Try

                    Case Else
                        'Add value list options
                        For J = 0 To Parameter.ValueList.Count - 1
                            ' A static list adds each ValueList entry's Value as an item.
                            ' Descriptions are not shown in the combo.
                            ParameterComboBox.Properties.Items.Add(Parameter.ValueList(J).Value)
                        Next

                End Select

                ' ControlsAdded becomes the combo's bottom edge, and the next parameter on this
                ' page is placed from there. For example, Y 65 plus a 20 px height gives 85.
                PageInfo.ControlsAdded = ParameterComboBox.Location.Y + ParameterComboBox.Height

            ' Value: a label above a free-text TextEdit. Placement and initial-value rules follow
            ' the Combobox branch with two differences. A variable filter shows
            ' PreviousVariableItem directly. A dynamic query can supply the text itself instead of
            ' a list of choices.
            Case "Value"

                Dim ParameterTextBox As New TextEdit
                Dim ParameterLabel As New LabelControl

                'Added to auto-size the height of the control.
                ParameterLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
                ParameterLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
                ParameterLabel.Appearance.Options.UseFont = True

                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
                Dim ScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                'Add objects to page
                ScrollableControl.Controls.Add(ParameterTextBox)
                ScrollableControl.Controls.Add(ParameterLabel)

                ParameterTextBox.Name = Parameter.Name.Replace("?", "")
                ParameterTextBox.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)
                ParameterLabel.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)

                If PageInfo.ControlsAdded > 0 Then
                    ParameterTextBox.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterTextBox.ClientSize.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterTextBox.ClientSize.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    ParameterTextBox.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterTextBox.ClientSize.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded)
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterTextBox.ClientSize.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded)
                    FirstControl.Add(ParameterTextBox)
                End If

                'Set Value
                If Parameter.Value = "" And Parameter.VariableFilter = False Then

                    If Parameter.DynamicDefaultValue Then
                        Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If ComboboxValues.Count > 0 Then
                            ParameterTextBox.EditValue = ComboboxValues(0)
                        End If
                    Else
                        ParameterTextBox.EditValue = Parameter.DefaultValue
                    End If

                ElseIf Parameter.VariableFilter Then
                    ' A variable-filter parameter shows PreviousVariableItem as it is, with no
                    ' lookup in Report.VariableFilters, so an empty item leaves the box blank.
                    ParameterTextBox.EditValue = Parameter.PreviousVariableItem

                Else

                    Select Case Parameter.DataType

                        Case "None"
                            ParameterTextBox.EditValue = Parameter.Value

                        Case "String"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterTextBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterTextBox.EditValue = Parameter.Value
                            End If

                        Case "DateTime"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterTextBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterTextBox.EditValue = Parameter.Value
                            End If

                        Case Else
                            ParameterTextBox.EditValue = Parameter.Value

                    End Select

                End If

                ' Dynamic Value parameters run their query only to fill in the text. Failures are
                ' logged as a warning and the text set above is kept.
                Select Case Parameter.Dynamic
                    Case True

                        Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                        Try

                            SplashScreenHandler = ShowProgressPanel()

                            Dim CurrentConnection As ConnectionSchema

                            'Change Connection if VoV
                            If RunInfo.IsVoV Then

                                For C = 0 To RunInfo.VoV.VoVJobs.Count - 1
                                    For CV = 0 To RunInfo.VoV.VoVJobs.Item(C).Parameters.Count - 1
                                        If RunInfo.VoV.VoVJobs.Item(C).Parameters.Item(CV).Name = Parameter.Name Then
                                            For VC = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                                ' Entries have the form view||connection. For
                                                ' example, "SalesView||MainDb" splits into
                                                ' "SalesView" and "MainDb". The view part is
                                                ' compared with the file name of the job's ViewName.
                                                ' A matching entry with no "||" has no second part,
                                                ' and indexing it throws into the Catch below.
                                                Dim ArrayView() As String = Split(RunInfo.VoV.ViewConnectionList(VC), "||")
                                                If ArrayView(0) = System.IO.Path.GetFileName(RunInfo.VoV.VoVJobs.Item(C).ViewName) Then
                                                    ' An unknown connection name is added and opened
                                                    ' before it is selected, so ReturnConnection below
                                                    ' finds it. The new selection is not undone when
                                                    ' this method returns.
                                                    If AppConnections.Exists(ArrayView(1)) Then
                                                        AppConnections.SetConnection(ArrayView(1))
                                                    Else
                                                        AppConnections.AddConnection(ArrayView(1))
                                                        AppConnections.OpenConnection(ArrayView(1))
                                                        AppConnections.SetConnection(ArrayView(1))
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            ' This leaves only the parameter loop; the job loop
                                            ' goes on. When several jobs have this parameter, the
                                            ' last one whose view appears in ViewConnectionList
                                            ' sets the connection.
                                            Exit For
                                        End If
                                    Next
                                Next

                            End If

                            CurrentConnection = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

                            Dim Query As String = Parameter.DynamicQuery
                            CurrentConnection = ResolveDynamicQueryConnection(CurrentConnection, Query)

                            'Update Parameters in Query
                            Dim GlobalReservedWordsClass As New NonRangedReservedWords

                            For G = 0 To GlobalReservedWordsClass.ReservedWords.Count - 1
                                Do While Regex.Match(Query, GlobalReservedWordsClass.ReservedWords(G), RegexOptions.IgnoreCase) IsNot Match.Empty
                                    Dim RegExPattern As String = GlobalReservedWordsClass.ReservedWords(G)
                                    Dim RegExMatch As Match = Regex.Match(Query, RegExPattern, RegexOptions.IgnoreCase)

                                    If RegExMatch.Success = True Then

                                        Query = ReservedWords.NonRangeReservedWords(GlobalReservedWordsClass.ReservedWords(G), RegExMatch.Value, Parameter, Query, True, CurrentConnection)

                                    End If
                                Loop
                            Next

                            Query = VDMMain.UpdateParameterQuery(Query, CurrentConnection)

                            ' The executed query text is logged at Info unless the view asks for
                            ' redaction, in which case only a fixed notice is written. The other
                            ' dynamic branches in this method do not log the query text.
                            Dim queryMessage As String = "Dynamic Query sent: " & Query

                            If RunInfo.View.RedactQuery Then
                                queryMessage = "Dynamic Query Redacted."
                            End If

                            WriteLog(ProcessID, RunInfo.View.ViewName, queryMessage, False, "", "Info", 27273, CurrentConnection, Nothing)

                            Dim tempDataTable As New DataTable
                            ' Same delayed reopen-and-close path as the Combobox branch, keyed on
                            ' QueryDelay and FirstDynamic. FirstDynamic is set again right after
                            ' the fill.
                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(CurrentConnection.ConnectionName) Then
                                    AppConnections.ReOpenConnection(CurrentConnection.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(CurrentConnection)
                                End If
                                Try
                                    CurrentConnection.FillDetail(tempDataTable, Query)
                                Finally
                                    CurrentConnection.DConnection.Connection.Close()
                                    AppConnections.ConnectionsInSearch.Remove(CurrentConnection)
                                End Try

                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & CurrentConnection.ConnectionName, False, "", "Info", 27893, CurrentConnection, Nothing)

                            Else
                                CurrentConnection.FillDetail(tempDataTable, Query)

                            End If

                            If tempDataTable.Columns.Count = 0 Then
                                tempDataTable = CurrentConnection.Result.Copy
                            End If

                            FirstDynamic = True

                            tempDataTable = DynamicParameterQueryMetadata.PrepareValues(tempDataTable, Query)

                            ' When DefaultValue, Value and the variable are all empty and the query
                            ' returns a row, the first column of the first row becomes the text.
                            ' Otherwise the query still runs but the text box keeps the value set above.
                            If tempDataTable.Rows.Count > 0 Then
                                If Parameter.DefaultValue = "" AndAlso Parameter.Value = "" AndAlso Not Parameter.VariableFilter Then
                                    ParameterTextBox.EditValue = tempDataTable.Rows(0)(0).ToString
                                End If
                            End If

                        Catch ex As Exception

                            WriteLog(ProcessID, RunInfo.View.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28893, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                        Finally
                            CloseProgressPanel(SplashScreenHandler)
                        End Try

                End Select

                ' The caption is set after the dynamic block, so it is still set when the query
                ' fails, because the Catch absorbs the error.
                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterLabel.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Description
                    Else
                        ParameterLabel.Text = Parameter.Description
                    End If
                End If

                PageInfo.ControlsAdded = ParameterTextBox.Location.Y + ParameterTextBox.Height

            ' Open Dialog: a label, a MemoEdit sized like a one-line text box, and a ".." button
            ' to its right whose Click goes to BtnClick. This branch runs no dynamic query, but
            ' DynamicDefaultValue is still honoured for the initial text.
            Case "Open Dialog"

                'Create Memo Control
                Dim ParameterMemo As New MemoEdit
                Dim ParameterLabel As New LabelControl

                'Added to auto-size the height of the control.
                ParameterLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
                ParameterLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
                ParameterLabel.Appearance.Options.UseFont = True

                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)

                Dim ParameterScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                ' This TextEdit is never added to the page. It only supplies the default
                ' single-line height, which the memo takes and the button copies.
                Dim ParameterTextBox As New TextEdit

                ParameterMemo.Height = ParameterTextBox.Height
                ParameterScrollableControl.Controls.Add(ParameterMemo)
                ParameterScrollableControl.Controls.Add(ParameterLabel)

                'Add Open File Button
                Dim ButtonOpenFile As New SimpleButton
                ButtonOpenFile.Width = 20
                ButtonOpenFile.Height = ParameterMemo.Height
                ButtonOpenFile.Text = ".."
                ParameterScrollableControl.Controls.Add(ButtonOpenFile)

                ParameterMemo.Name = Parameter.Name.Replace("?", "")
                ButtonOpenFile.Name = "Btn" & ParameterMemo.Name
                ParameterMemo.Width = ParameterScrollableControl.ClientSize.Width - (ParameterScrollableControl.ClientSize.Width * 0.2)
                ParameterLabel.Width = ParameterScrollableControl.ClientSize.Width - (ParameterScrollableControl.ClientSize.Width * 0.2)
                If PageInfo.ControlsAdded > 0 Then
                    ParameterMemo.Location = New Point(ParameterScrollableControl.ClientSize.Width / 2 - ParameterMemo.ClientSize.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                    ParameterLabel.Location = New Point(ParameterScrollableControl.ClientSize.Width / 2 - ParameterMemo.ClientSize.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    ParameterMemo.Location = New Point(ParameterScrollableControl.ClientSize.Width / 2 - ParameterMemo.ClientSize.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded)
                    ParameterLabel.Location = New Point(ParameterScrollableControl.ClientSize.Width / 2 - ParameterMemo.ClientSize.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded)
                    ' For the first parameter on a page, the memo itself is recorded in
                    ' FirstControl, not the button.
                    FirstControl.Add(ParameterMemo)
                End If
                ' The memo first gets 80% of the client width and is centred. Here its width is
                ' cut to its client width minus 30, and the button is placed 10 px to its right.
                ' With a 400 px client width, ignoring the border, the memo is 370 wide and the
                ' button's Left is the memo's Left + 380. The button's 20 px then end at the
                ' memo's Left + 400, the memo's original right edge.
                ParameterMemo.Width = ParameterMemo.ClientSize.Width - 30
                ButtonOpenFile.Top = ParameterMemo.Top
                ButtonOpenFile.Left = ParameterMemo.Left + ParameterMemo.ClientSize.Width + 10

                AddHandler ButtonOpenFile.Click, AddressOf BtnClick

                ' The initial text follows the same order as the Value branch. The default is used
                ' when Value is empty, PreviousVariableItem for variable filters, and otherwise
                ' Value, with ObjectIdentifier removed for String and DateTime.
                If Parameter.Value = "" And Parameter.VariableFilter = False Then

                    If Parameter.DynamicDefaultValue Then
                        Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If ComboboxValues.Count > 0 Then
                            ParameterMemo.EditValue = ComboboxValues(0)
                        End If
                    Else
                        ParameterMemo.EditValue = Parameter.DefaultValue
                    End If

                ElseIf Parameter.VariableFilter Then
                    ParameterMemo.EditValue = Parameter.PreviousVariableItem

                Else

                    Select Case Parameter.DataType

                        Case "None"
                            ParameterMemo.EditValue = Parameter.Value

                        Case "String"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterMemo.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterMemo.EditValue = Parameter.Value
                            End If

                        Case "DateTime"

                            If Parameter.ObjectIdentifier <> "" Then
                                ParameterMemo.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ParameterMemo.EditValue = Parameter.Value
                            End If

                        Case Else
                            ParameterMemo.EditValue = Parameter.Value

                    End Select

                End If

                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterLabel.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Description
                    Else
                        ParameterLabel.Text = Parameter.Description
                    End If
                End If

                PageInfo.ControlsAdded = ParameterMemo.Location.Y + ParameterMemo.Height

            ' IN: a captioned group. On the left are a free-entry text box and, below it, a grid
            ' of available values. On the right is a list of selected values, with add and remove
            ' buttons in a middle column. The group is 60% of the wizard's height and 80% of the
            ' scroll area's width.
            Case "IN"

                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
                Dim ScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                Dim ParameterGroupControl As New GroupControl With {.ShowCaption = True,
                    .Name = Parameter.Name.Replace("?", "")}
                ScrollableControl.Controls.Add(ParameterGroupControl)
                ParameterGroupControl.AppearanceCaption.Options.UseFont = True
                ParameterGroupControl.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)
                ParameterGroupControl.Height = WizardControl1.Height * 0.6

                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterGroupControl.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterGroupControl.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterGroupControl.Text = "*" & Parameter.Description
                    Else
                        ParameterGroupControl.Text = Parameter.Description
                    End If
                End If

                ' The group's top is 1 * heightscale on an empty page. Otherwise it is that plus
                ' the previous bottom plus 5 * heightscale: with heightscale 1 and a previous
                ' bottom of 85, Y = 1 + 85 + 5 = 91. The group has no separate label; its caption
                ' is the text set above.
                If PageInfo.ControlsAdded > 0 Then
                    ParameterGroupControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterGroupControl.Width / 2, (1 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    ParameterGroupControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterGroupControl.Width / 2, (1 * heightscale))
                    FirstControl.Add(ParameterGroupControl)
                End If

                ' x is the left margin, w the width of the middle button column, and spacer the
                ' gap on each side of it. middleX is the button column's left edge, and the two
                ' available widths are what remains on each side.
                Dim x As Integer = 20 * widthscale
                Dim w As Integer = 24 * widthscale
                Dim spacer As Integer = 18 * widthscale
                Dim middleX As Integer = ParameterGroupControl.Width / 2 - w / 2
                Dim availableLeft As Integer = middleX - x - spacer
                Dim availableRight As Integer = (ParameterGroupControl.Width - x) - (middleX + w) - spacer
                ' The grid width is the smaller side space but never less than 160 * widthscale.
                ' For a 400 px group with widthscale 1, middleX is 188 and both sides are 150, so
                ' 160 is used. For a 600 px group, middleX is 288, both sides are 250, and the
                ' width is 250. The entry box and the selected list reuse this width.
                Dim gvWidth As Integer = Math.Max(CInt(160 * widthscale), Math.Min(availableLeft, availableRight))

                'Grid Controls
                Dim gc As New GridControl
                ' The grid is read-only, with multi-row selection and no grouping, column moving,
                ' indicator or row lines. Values reach the selected list through the buttons and
                ' the double-click handler, not by editing cells.
                Dim gv As New DevExpress.XtraGrid.Views.Grid.GridView(gc)
                gc.MainView = gv
                gv.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowGroupedColumns = False
                gv.OptionsView.ShowGroupPanel = False
                gv.OptionsView.ShowIndicator = False
                gv.OptionsSelection.MultiSelect = True
                gv.OptionsCustomization.AllowColumnMoving = False
                gv.OptionsCustomization.AllowGroup = False
                gv.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
                gv.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsBehavior.Editable = False
                ParameterGroupControl.Controls.Add(gc)
                gc.Width = gvWidth
                ' The grid is 25 * heightscale shorter than the selected list, leaving room for
                ' the entry box above it. With a 470 px wizard and heightscale 1, the list is 200
                ' and the grid 175.
                gc.Height = (WizardControl1.Height / 2.35) - (25 * heightscale)
                ' Child names are fixed strings ("ValueList", "IndividualValue", "SelectedList")
                ' in every IN group. Only the group carries the parameter name, so the controls of
                ' different parameters are told apart by their parent group.
                gc.Name = "ValueList"

                ' For dynamic IN parameters, the prepared result table is bound to the grid with
                ' all its columns, and column captions come from
                ' ApplyDynamicParameterColumnCaptions. If anything fails, the error is logged and
                ' the grid is left without a data source.
                Select Case Parameter.Dynamic
                    Case True

                        Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                        Try

                            SplashScreenHandler = ShowProgressPanel()

                            Dim CurrentConnection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

                            Dim Query As String = Parameter.DynamicQuery
                            CurrentConnection = ResolveDynamicQueryConnection(CurrentConnection, Query)

                            'Update Parameters in Query
                            Dim GlobalReservedWordsClass As New NonRangedReservedWords

                            For G = 0 To GlobalReservedWordsClass.ReservedWords.Count - 1
                                Do While Regex.Match(Query, GlobalReservedWordsClass.ReservedWords(G), RegexOptions.IgnoreCase) IsNot Match.Empty
                                    Dim RegExPattern As String = GlobalReservedWordsClass.ReservedWords(G)
                                    Dim RegExMatch As Match = Regex.Match(Query, RegExPattern, RegexOptions.IgnoreCase)

                                    If RegExMatch.Success = True Then

                                        Query = ReservedWords.NonRangeReservedWords(GlobalReservedWordsClass.ReservedWords(G), RegExMatch.Value, Parameter, Query, True, CurrentConnection)

                                    End If
                                Loop
                            Next

                            Query = UpdateParameterQuery(Query, CurrentConnection)

                            Dim tempDataTable As New DataTable

                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(CurrentConnection.ConnectionName) Then
                                    AppConnections.ReOpenConnection(CurrentConnection.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(CurrentConnection)
                                End If
                                Try
                                    CurrentConnection.FillDetail(tempDataTable, Query)
                                Finally
                                    CurrentConnection.DConnection.Connection.Close()
                                    AppConnections.ConnectionsInSearch.Remove(CurrentConnection)
                                End Try

                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & CurrentConnection.ConnectionName, False, "", "Info", 27895, CurrentConnection, Nothing)

                            Else
                                CurrentConnection.FillDetail(tempDataTable, Query)

                            End If

                            If tempDataTable.Columns.Count = 0 Then
                                tempDataTable = CurrentConnection.Result.Copy
                            End If

                            FirstDynamic = True

                            tempDataTable = DynamicParameterQueryMetadata.PrepareValues(tempDataTable, Query)
                            Dim dsSource As DataTable = tempDataTable

                            gc.DataSource = dsSource
                            ApplyDynamicParameterColumnCaptions(gv, Query, dsSource)

                        Catch ex As Exception

                            WriteLog(ProcessID, RunInfo.View.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28994, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                        Finally
                            CloseProgressPanel(SplashScreenHandler)
                        End Try

                    Case Else
                        ' A static list becomes a two-column table, Value then Description, with
                        ' one row per ValueList entry in order.
                        Dim dsSource As New DataTable
                        dsSource.Columns.Add("Value")
                        dsSource.Columns.Add("Description")
                        For V = 0 To Parameter.ValueList.Count - 1
                            Dim dr As DataRow = dsSource.NewRow
                            dr.Item(0) = Parameter.ValueList(V).Value
                            dr.Item(1) = Parameter.ValueList(V).Description
                            dsSource.Rows.Add(dr)
                        Next
                        gc.DataSource = dsSource

                End Select

                ' Double-clicking the grid is handled by DynamicDoubleClickAddListBoxItem, whether
                ' the source is a query result or the static table.
                AddHandler gc.MouseDoubleClick, AddressOf DynamicDoubleClickAddListBoxItem

                Dim IndividualValue As New TextEdit
                ParameterGroupControl.Controls.Add(IndividualValue)
                ' The entry box's top is the group's vertical centre minus half the list height,
                ' plus 5 * heightscale. For a 470 px wizard: group 282, list 200, so Y = 141 - 100
                ' + 5 = 46, the same top as the selected list.
                IndividualValue.Location = New Point(x, ((ParameterGroupControl.Height / 2 - (WizardControl1.Height / 2.35) / 2) + (5 * heightscale)))
                IndividualValue.Width = gc.Width
                IndividualValue.Name = "IndividualValue"
                AddHandler IndividualValue.KeyPress, AddressOf AddIndividualItemKeyPress
                AddHandler IndividualValue.KeyDown, AddressOf TxtItems_KeyDown

                Dim AddButton As New SimpleButton
                AddButton.ImageOptions.SvgImage = SVGParametersImageCollection.Item(4)
                AddButton.ImageOptions.SvgImageSize = New Size(18, 18)
                ParameterGroupControl.Controls.Add(AddButton)
                AddButton.Width = 24 * widthscale
                AddButton.Height = 20 * heightscale
                AddButton.Location = New Point(ParameterGroupControl.Width / 2 - AddButton.Width / 2, IndividualValue.Location.Y)
                ' A typed value reaches the selected list through this button or through the
                ' KeyPress and KeyDown handlers attached to the entry box above.
                AddHandler AddButton.Click, AddressOf AddIndividualItem

                ' The grid starts 5 * heightscale below the entry box, so the entry box and grid
                ' together span roughly the selected list's height.
                gc.Location = New Point(x, IndividualValue.Location.Y + IndividualValue.Height + (5 * heightscale))

                Dim SelectedList As New ListBoxControl
                ParameterGroupControl.Controls.Add(SelectedList)
                SelectedList.Width = gc.Width
                SelectedList.Height = WizardControl1.Height / 2.35
                ' X = middleX + w + spacer starts the list right after the button column, at 188 +
                ' 24 + 18 = 230 in a 400 px group. The list is vertically centred with the same 5
                ' * heightscale shift as the entry box.
                SelectedList.Location = New Point(middleX + w + spacer, ((ParameterGroupControl.Height / 2 - SelectedList.Height / 2) + (5 * heightscale)))

                'Add Current Values
                If Parameter.Value = Parameter.DefaultQueryValue Then
                    Parameter.Value = ""
                End If

                ' A stored Value wins; otherwise a non-empty DefaultValue fills the list. A
                ' DynamicDefaultValue parameter with an empty DefaultValue therefore starts with
                ' an empty list. The single-value types, by contrast, run the default query
                ' whenever Value is empty.
                If Parameter.Value <> "" Then
                    AddCurrentValuesToSelectedList(SelectedList, Parameter, Parameter.Value)
                ElseIf Parameter.DefaultValue <> "" Then

                    ' For a dynamic default, every value returned is added, in order, not just the
                    ' first as in the single-value types.
                    If Parameter.DynamicDefaultValue Then
                        Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If ComboboxValues.Count > 0 Then
                            Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                            ' An exception while adding items is not rethrown. The overlay is
                            ' closed in Catch and again in Finally.
                            Try
                                SplashScreenHandler = ShowProgressPanel()
                                For C = 0 To ComboboxValues.Count - 1
                                    SelectedList.Items.Add(ComboboxValues(C))
                                Next
                            Catch ex As Exception
                                CloseProgressPanel(SplashScreenHandler)
                            Finally
                                CloseProgressPanel(SplashScreenHandler)
                            End Try
                        End If

                    Else
                        AddCurrentValuesToSelectedList(SelectedList, Parameter, Parameter.DefaultValue)
                    End If

                End If

                SelectedList.Name = "SelectedList"
                ' MultiExtended allows several entries to be picked with Shift and Ctrl, so the
                ' remove button can act on more than one entry.
                SelectedList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
                AddHandler SelectedList.MouseDoubleClick, AddressOf DoubleClickRemoveListboxItem

                'Add Buttons

                'Add Single Add Button
                Dim AddSingleItem As New SimpleButton
                AddSingleItem.ImageOptions.SvgImage = SVGParametersImageCollection.Item(0)
                ParameterGroupControl.Controls.Add(AddSingleItem)
                AddSingleItem.Width = 24 * widthscale
                AddSingleItem.Height = 24 * heightscale
                ' The middle column stacks four buttons. Add one sits at the grid top + 25 and Add
                ' all at + 55. Remove all sits at the grid bottom - 80 and Remove one at bottom -
                ' 50 (all scaled). With heightscale 1 and a 175 px grid, they sit at offsets 25,
                ' 55, 95 and 125 below the grid top.
                AddSingleItem.Location = New Point(ParameterGroupControl.Width / 2 - AddSingleItem.Width / 2, gc.Location.Y + (25 * heightscale))
                ' Dynamic parameters get the Bound handlers, which work with the grid bound to the
                ' query table. Static parameters get the plain handlers.
                If Parameter.Dynamic Then
                    AddHandler AddSingleItem.Click, AddressOf AddListBoxItemBound
                Else
                    AddHandler AddSingleItem.Click, AddressOf AddListBoxItem
                End If

                'Add All Add Button
                Dim AddAllItems As New SimpleButton
                AddAllItems.ImageOptions.SvgImage = SVGParametersImageCollection.Item(1)
                ParameterGroupControl.Controls.Add(AddAllItems)
                AddAllItems.Width = 24 * widthscale
                AddAllItems.Height = 24 * heightscale
                AddAllItems.Location = New Point(ParameterGroupControl.Width / 2 - AddAllItems.Width / 2, gc.Location.Y + (55 * heightscale))
                If Parameter.Dynamic Then
                    AddHandler AddAllItems.Click, AddressOf AddAllListBoxItemBound
                Else
                    AddHandler AddAllItems.Click, AddressOf AddAllListBoxItem
                End If

                'Add Remove Item Button
                Dim RemoveItem As New SimpleButton
                RemoveItem.ImageOptions.SvgImage = SVGParametersImageCollection.Item(2)
                ParameterGroupControl.Controls.Add(RemoveItem)
                RemoveItem.Width = 24 * widthscale
                RemoveItem.Height = 24 * heightscale
                RemoveItem.Location = New Point(ParameterGroupControl.Width / 2 - RemoveItem.Width / 2, gc.Location.Y + gc.Height - (50 * heightscale))
                AddHandler RemoveItem.Click, AddressOf RemoveListboxItem

                'Add Remove All Items Button
                Dim RemoveAllItems As New SimpleButton
                RemoveAllItems.ImageOptions.SvgImage = SVGParametersImageCollection.Item(3)
                ParameterGroupControl.Controls.Add(RemoveAllItems)
                RemoveAllItems.Width = 24 * widthscale
                RemoveAllItems.Height = 24 * heightscale
                RemoveAllItems.Location = New Point(ParameterGroupControl.Width / 2 - RemoveAllItems.Width / 2, gc.Location.Y + gc.Height - (80 * heightscale))
                AddHandler RemoveAllItems.Click, AddressOf RemoveAllListboxItem

                ' The next parameter on the page starts below the whole group, not below any of
                ' its children.
                PageInfo.ControlsAdded = ParameterGroupControl.Location.Y + ParameterGroupControl.Height

            ' IN No Parenthesis builds the same group, grid, entry box, list and buttons with the
            ' same handlers as IN. It differs only in the top offset below, which adds a plain 1
            ' instead of 1 * heightscale, in the log code, and in the Type value itself.
            Case "IN No Parenthesis"

                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
                Dim ScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                Dim ParameterGroupControl As New GroupControl With {.ShowCaption = True,
                    .Name = Parameter.Name.Replace("?", "")}
                ScrollableControl.Controls.Add(ParameterGroupControl)
                ParameterGroupControl.AppearanceCaption.Options.UseFont = True
                ParameterGroupControl.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)
                ParameterGroupControl.Height = WizardControl1.Height * 0.6

                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterGroupControl.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterGroupControl.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterGroupControl.Text = "*" & Parameter.Description
                    Else
                        ParameterGroupControl.Text = Parameter.Description
                    End If
                End If

                If PageInfo.ControlsAdded > 0 Then
                    ParameterGroupControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterGroupControl.Width / 2, 1 + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    ParameterGroupControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - ParameterGroupControl.Width / 2, 1 * heightscale)
                    FirstControl.Add(ParameterGroupControl)
                End If

                Dim x As Integer = 20 * widthscale
                Dim w As Integer = 24 * widthscale
                Dim spacer As Integer = 18 * widthscale
                Dim middleX As Integer = ParameterGroupControl.Width / 2 - w / 2
                Dim availableLeft As Integer = middleX - x - spacer
                Dim availableRight As Integer = (ParameterGroupControl.Width - x) - (middleX + w) - spacer
                Dim gvWidth As Integer = Math.Max(CInt(160 * widthscale), Math.Min(availableLeft, availableRight))

                'Grid Controls
                Dim gc As New GridControl
                Dim gv As New DevExpress.XtraGrid.Views.Grid.GridView(gc)
                gc.MainView = gv
                gv.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsView.ShowGroupedColumns = False
                gv.OptionsView.ShowGroupPanel = False
                gv.OptionsView.ShowIndicator = False
                gv.OptionsCustomization.AllowColumnMoving = False
                gv.OptionsCustomization.AllowGroup = False
                gv.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
                gv.OptionsSelection.MultiSelect = True
                gv.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
                gv.OptionsBehavior.Editable = False
                ParameterGroupControl.Controls.Add(gc)
                gc.Width = gvWidth
                gc.Height = (WizardControl1.Height / 2.35) - (25 * heightscale)
                gc.Name = "ValueList"

                ' Same dynamic path as IN: reserved-word substitution, UpdateParameterQuery, the
                ' optional delayed fill, then PrepareValues, grid binding and caption setup.
                Select Case Parameter.Dynamic
                    Case True

                        Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                        Try

                            SplashScreenHandler = ShowProgressPanel()

                            Dim CurrentConnection As ConnectionSchema = AppConnections.ReturnConnection(AppConnections.SelectedConnection)

                            Dim Query As String = Parameter.DynamicQuery
                            CurrentConnection = ResolveDynamicQueryConnection(CurrentConnection, Query)

                            'Update Parameters in Query
                            Dim GlobalReservedWordsClass As New NonRangedReservedWords

                            For G = 0 To GlobalReservedWordsClass.ReservedWords.Count - 1
                                Do While Regex.Match(Query, GlobalReservedWordsClass.ReservedWords(G), RegexOptions.IgnoreCase) IsNot Match.Empty
                                    Dim RegExPattern As String = GlobalReservedWordsClass.ReservedWords(G)
                                    Dim RegExMatch As Match = Regex.Match(Query, RegExPattern, RegexOptions.IgnoreCase)

                                    If RegExMatch.Success = True Then

                                        Query = ReservedWords.NonRangeReservedWords(GlobalReservedWordsClass.ReservedWords(G), RegExMatch.Value, Parameter, Query, True, CurrentConnection)

                                    End If
                                Loop
                            Next

                            Query = UpdateParameterQuery(Query, CurrentConnection)

                            Dim tempDataTable As New DataTable

                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(CurrentConnection.ConnectionName) Then
                                    AppConnections.ReOpenConnection(CurrentConnection.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(CurrentConnection)
                                End If
                                Try
                                    CurrentConnection.FillDetail(tempDataTable, Query)
                                Finally
                                    CurrentConnection.DConnection.Connection.Close()
                                    AppConnections.ConnectionsInSearch.Remove(CurrentConnection)
                                End Try

                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Removed from In Search: " & CurrentConnection.ConnectionName, False, "", "Info", 27896, CurrentConnection, Nothing)

                            Else
                                CurrentConnection.FillDetail(tempDataTable, Query)

                            End If

                            If tempDataTable.Columns.Count = 0 Then
                                tempDataTable = CurrentConnection.Result.Copy
                            End If

                            FirstDynamic = True

                            tempDataTable = DynamicParameterQueryMetadata.PrepareValues(tempDataTable, Query)
                            Dim dsSource As DataTable = tempDataTable
                            gc.DataSource = dsSource
                            ApplyDynamicParameterColumnCaptions(gv, Query, dsSource)

                        Catch ex As Exception

                            WriteLog(ProcessID, RunInfo.View.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28995, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)

                        Finally
                            CloseProgressPanel(SplashScreenHandler)
                        End Try

                    Case Else
                        Dim dsSource As New DataTable
                        dsSource.Columns.Add("Value")
                        dsSource.Columns.Add("Description")
                        For V = 0 To Parameter.ValueList.Count - 1
                            Dim dr As DataRow = dsSource.NewRow
                            dr.Item(0) = Parameter.ValueList(V).Value
                            dr.Item(1) = Parameter.ValueList(V).Description
                            dsSource.Rows.Add(dr)
                        Next
                        gc.DataSource = dsSource

                End Select

                AddHandler gc.MouseDoubleClick, AddressOf DynamicDoubleClickAddListBoxItem

                Dim IndividualValue As New TextEdit
                ParameterGroupControl.Controls.Add(IndividualValue)
                IndividualValue.Location = New Point(x, ((ParameterGroupControl.Height / 2 - (WizardControl1.Height / 2.35) / 2) + (5 * heightscale)))
                IndividualValue.Width = gc.Width
                IndividualValue.Name = "IndividualValue"
                AddHandler IndividualValue.KeyPress, AddressOf AddIndividualItemKeyPress
                AddHandler IndividualValue.KeyDown, AddressOf TxtItems_KeyDown

                Dim AddButton As New SimpleButton
                AddButton.ImageOptions.SvgImage = SVGParametersImageCollection.Item(4)
                AddButton.ImageOptions.SvgImageSize = New Size(18, 18)
                ParameterGroupControl.Controls.Add(AddButton)
                AddButton.Width = 24 * widthscale
                AddButton.Height = 20 * heightscale
                AddButton.Location = New Point(ParameterGroupControl.Width / 2 - AddButton.Width / 2, IndividualValue.Location.Y)
                AddHandler AddButton.Click, AddressOf AddIndividualItem

                gc.Location = New Point(x, IndividualValue.Location.Y + IndividualValue.Height + (5 * heightscale))

                Dim SelectedList As New ListBoxControl
                ParameterGroupControl.Controls.Add(SelectedList)
                SelectedList.Width = gc.Width
                SelectedList.Height = WizardControl1.Height / 2.35
                SelectedList.Location = New Point(middleX + w + spacer, ((ParameterGroupControl.Height / 2 - SelectedList.Height / 2) + (5 * heightscale)))

                'Add Current Values
                If Parameter.Value = Parameter.DefaultQueryValue Then
                    Parameter.Value = ""
                End If

                If Parameter.Value <> "" Then
                    AddCurrentValuesToSelectedList(SelectedList, Parameter, Parameter.Value)
                ElseIf Parameter.DefaultValue <> "" Then

                    If Parameter.DynamicDefaultValue Then
                        Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If ComboboxValues.Count > 0 Then
                            Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing
                            Try
                                SplashScreenHandler = ShowProgressPanel()
                                For C = 0 To ComboboxValues.Count - 1
                                    SelectedList.Items.Add(ComboboxValues(C))
                                Next
                            Catch ex As Exception
                                CloseProgressPanel(SplashScreenHandler)
                            Finally
                                CloseProgressPanel(SplashScreenHandler)
                            End Try
                        End If

                    Else
                        AddCurrentValuesToSelectedList(SelectedList, Parameter, Parameter.DefaultValue)
                    End If

                End If

                SelectedList.Name = "SelectedList"
                SelectedList.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
                AddHandler SelectedList.MouseDoubleClick, AddressOf DoubleClickRemoveListboxItem

                'Add Buttons

                'Add Single Add Button
                Dim AddSingleItem As New SimpleButton
                AddSingleItem.ImageOptions.SvgImage = SVGParametersImageCollection.Item(0)
                ParameterGroupControl.Controls.Add(AddSingleItem)
                AddSingleItem.Width = 24 * widthscale
                AddSingleItem.Height = 24 * heightscale
                AddSingleItem.Location = New Point(ParameterGroupControl.Width / 2 - AddSingleItem.Width / 2, gc.Location.Y + (25 * heightscale))
                If Parameter.Dynamic Then
                    AddHandler AddSingleItem.Click, AddressOf AddListBoxItemBound
                Else
                    AddHandler AddSingleItem.Click, AddressOf AddListBoxItem
                End If

                'Add All Add Button
                Dim AddAllItems As New SimpleButton
                AddAllItems.ImageOptions.SvgImage = SVGParametersImageCollection.Item(1)
                ParameterGroupControl.Controls.Add(AddAllItems)
                AddAllItems.Width = 24 * widthscale
                AddAllItems.Height = 24 * heightscale
                AddAllItems.Location = New Point(ParameterGroupControl.Width / 2 - AddAllItems.Width / 2, gc.Location.Y + (55 * heightscale))
                If Parameter.Dynamic Then
                    AddHandler AddAllItems.Click, AddressOf AddAllListBoxItemBound
                Else
                    AddHandler AddAllItems.Click, AddressOf AddAllListBoxItem
                End If

                'Add Remove Item Button
                Dim RemoveItem As New SimpleButton
                RemoveItem.ImageOptions.SvgImage = SVGParametersImageCollection.Item(2)
                ParameterGroupControl.Controls.Add(RemoveItem)
                RemoveItem.Width = 24 * widthscale
                RemoveItem.Height = 24 * heightscale
                RemoveItem.Location = New Point(ParameterGroupControl.Width / 2 - RemoveItem.Width / 2, gc.Location.Y + gc.Height - (50 * heightscale))
                AddHandler RemoveItem.Click, AddressOf RemoveListboxItem

                'Add Remove All Items Button
                Dim RemoveAllItems As New SimpleButton
                RemoveAllItems.ImageOptions.SvgImage = SVGParametersImageCollection.Item(3)
                ParameterGroupControl.Controls.Add(RemoveAllItems)
                RemoveAllItems.Width = 24 * widthscale
                RemoveAllItems.Height = 24 * heightscale
                RemoveAllItems.Location = New Point(ParameterGroupControl.Width / 2 - RemoveAllItems.Width / 2, gc.Location.Y + gc.Height - (80 * heightscale))
                AddHandler RemoveAllItems.Click, AddressOf RemoveAllListboxItem

                PageInfo.ControlsAdded = ParameterGroupControl.Location.Y + ParameterGroupControl.Height

            ' Date Time Picker: a borderless panel holding two editors in the same rectangle. A
            ' DateEdit takes literal dates and times, and a ComboBoxEdit takes date reserved
            ' words. SetDateReservedEditorMode, called with the panel, picks which one is in use.
            Case "Date Time Picker"

                Dim DatePanelControl As New PanelControl
                Dim ParameterTextBox As New DateEdit
                Dim ParameterComboBox As New ComboBoxEdit
                Dim ParameterLabel As New LabelControl

                'Added to auto-size the height of the control.
                ParameterLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
                ParameterLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
                ParameterLabel.Appearance.Options.UseFont = True

                Dim PageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
                Dim ScrollableControl As XtraScrollableControl = GetScrollableControl(ParameterPage)

                DatePanelControl.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                ' The panel carries the ViewParameter in Tag, so the panel is the object that
                ' links the two editors to their parameter.
                DatePanelControl.Tag = Parameter
                ParameterTextBox.Properties.DisplayFormat.FormatType = FormatType.DateTime
                ParameterTextBox.Properties.UseMaskAsDisplayFormat = False

                ' The mask depends on the picker type. A date uses DateFormat. Date and Time joins
                ' DateFormat and TimeFormat with a space. Time uses TimeFormat and turns off
                ' calendar editing. Any other picker type sets no mask and keeps the plain
                ' DateTime display format.
                Select Case Parameter.DateTimePickerType
                    Case DateValueMode
                        ParameterTextBox.Properties.MaskSettings.MaskExpression = Parameter.DateFormat
                        'Added for NLS
                        If VDMSettings.NLSDates Then
                            ParameterTextBox.Properties.MaskSettings.MaskExpression = "yyyy-MM-dd"
                            ParameterTextBox.Properties.UseMaskAsDisplayFormat = True
                        End If
                    Case "Date and Time"
                        ParameterTextBox.Properties.MaskSettings.MaskExpression = Parameter.DateFormat & " " & Parameter.TimeFormat
                        ParameterTextBox.Properties.VistaEditTime = DefaultBoolean.True
                        ParameterTextBox.Properties.UseMaskAsDisplayFormat = True
                    Case "Time"
                        ParameterTextBox.Properties.MaskSettings.MaskExpression = Parameter.TimeFormat
                        ParameterTextBox.Properties.VistaEditTime = DefaultBoolean.True
                        ParameterTextBox.Properties.CalendarDateEditing = False
                        ParameterTextBox.Properties.UseMaskAsDisplayFormat = True
                End Select

                ParameterTextBox.Name = "DateValue"
                ' Both editors get the same mode button from CreateDateReservedModeButton and
                ' share DateReservedEditor_ButtonClick, so the button can switch between them from
                ' either editor.
                ParameterTextBox.Properties.Buttons.Add(CreateDateReservedModeButton(DateValueMode))
                ApplyParameterEditorFont(ParameterTextBox, False)
                AddHandler ParameterTextBox.ButtonClick, AddressOf DateReservedEditor_ButtonClick

                ParameterComboBox.Name = "ReservedWordValue"
                ' Standard style lets the user type any text, while the suggestion list and
                ' AutoComplete offer the known reserved words.
                ParameterComboBox.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.Standard
                ParameterComboBox.Properties.Items.AddRange(GetDateReservedWordSuggestions().ToArray)
                ParameterComboBox.Properties.AutoComplete = True
                ParameterComboBox.Properties.Buttons.Add(CreateDateReservedModeButton(DateValueMode))
                ApplyParameterEditorFont(ParameterComboBox, False)
                AddHandler ParameterComboBox.ButtonClick, AddressOf DateReservedEditor_ButtonClick
                AddHandler ParameterComboBox.EditValueChanged, AddressOf DateReservedWord_EditValueChanged
                AddHandler ParameterComboBox.Enter, AddressOf DateReservedWord_EnterOrLeave
                AddHandler ParameterComboBox.Leave, AddressOf DateReservedWord_EnterOrLeave

                'Add objects to page
                ScrollableControl.Controls.Add(DatePanelControl)
                ScrollableControl.Controls.Add(ParameterLabel)

                DatePanelControl.Name = Parameter.Name.Replace("?", "")
                DatePanelControl.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)
                ' The panel's height is fixed at 28 * heightscale. Both editors are stretched to
                ' it below, so the page edge moves by exactly that much plus the gaps.
                DatePanelControl.Height = 28 * heightscale
                ParameterLabel.Width = ScrollableControl.ClientSize.Width - (ScrollableControl.ClientSize.Width * 0.2)

                If PageInfo.ControlsAdded > 0 Then
                    DatePanelControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - DatePanelControl.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - DatePanelControl.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded + (5 * heightscale))
                Else
                    DatePanelControl.Location = New Point(ScrollableControl.ClientSize.Width / 2 - DatePanelControl.Width / 2, (20 * heightscale) + PageInfo.ControlsAdded)
                    ParameterLabel.Location = New Point(ScrollableControl.ClientSize.Width / 2 - DatePanelControl.Width / 2, (5 * heightscale) + PageInfo.ControlsAdded)
                    ' Here the DateEdit inside the panel, not the panel, is recorded as the page's
                    ' first control.
                    FirstControl.Add(ParameterTextBox)
                End If

                ' The two editors share position and size exactly, so only the mode set at the end
                ' decides which one the user works with.
                DatePanelControl.Controls.Add(ParameterTextBox)
                DatePanelControl.Controls.Add(ParameterComboBox)
                ParameterTextBox.Location = New Point(0, 0)
                ParameterTextBox.Width = DatePanelControl.Width
                ParameterTextBox.Height = DatePanelControl.Height
                ParameterComboBox.Location = ParameterTextBox.Location
                ParameterComboBox.Width = ParameterTextBox.Width
                ParameterComboBox.Height = ParameterTextBox.Height

                'Set Value
                Dim sReservedValue As String = ""
                ' A stored Value equal to DefaultQueryValue is cleared on the Parameter object, as
                ' in the IN types.
                If Parameter.Value = Parameter.DefaultQueryValue Then
                    Parameter.Value = ""
                End If
                ' A stored value that is already a date reserved word is used as it is, skipping
                ' the data-type handling below.
                If IsDateReservedWordValue(Parameter.Value) Then
                    sReservedValue = Parameter.Value
                Else
                    ' The default is used only when there is no stored value, as in the other
                    ' parameter types; a stored value is shown by the Else branch below.
                    If Parameter.DefaultValue <> "" AndAlso Parameter.Value = "" Then

                        Dim defaultMatch As Boolean = False

                        ' The reserved-word patterns are scanned against DefaultValue, which
                        ' itself is not changed. On the first pattern that matches,
                        ' NonRangeReservedWords resolves it with no connection. Exit For then
                        ' leaves both the Do loop and the For loop, so only the first matching
                        ' pattern in list order counts.
                        Dim GlobalReservedWordsClass As New NonRangedReservedWords

                        For G = 0 To GlobalReservedWordsClass.ReservedWords.Count - 1
                            Do While Regex.Match(Parameter.DefaultValue, GlobalReservedWordsClass.ReservedWords(G), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim RegExPattern As String = GlobalReservedWordsClass.ReservedWords(G)
                                Dim RegExMatch As Match = Regex.Match(Parameter.DefaultValue, RegExPattern, RegexOptions.IgnoreCase)

                                If RegExMatch.Success = True Then

                                    ' Every ' and space is removed from the resolved text; for
                                    ' example, "'a b'" becomes ab.
                                    sReservedValue = ReservedWords.NonRangeReservedWords(GlobalReservedWordsClass.ReservedWords(G), RegExMatch.Value, Parameter, Parameter.DefaultValue, True, Nothing).Replace("'", "").Replace(" ", "")
                                    defaultMatch = True
                                    Exit For
                                End If
                            Loop
                        Next

                        ' If no reserved word matched, the default is used as in the other types.
                        ' That is the first value of a dynamic default query, or DefaultValue
                        ' itself.
                        If Not defaultMatch Then

                            If Parameter.DynamicDefaultValue Then
                                Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                                If ComboboxValues.Count > 0 Then
                                    sReservedValue = ComboboxValues(0)
                                End If
                            Else
                                sReservedValue = Parameter.DefaultValue
                            End If

                        End If
                    ElseIf Parameter.Value = "" Then
                        If Parameter.DynamicDefaultValue Then
                            Dim ComboboxValues As List(Of String) = ProcessDefaultValueQuery(Parameter)
                            If ComboboxValues.Count > 0 Then
                                sReservedValue = ComboboxValues(0)
                            End If
                        Else
                            sReservedValue = Parameter.DefaultValue
                        End If
                    Else

                        ' A stored value that is not a reserved word gets the same
                        ' ObjectIdentifier handling as the single-value types.
                        Select Case Parameter.DataType

                            Case "None"
                                sReservedValue = Parameter.Value

                            Case "String"

                                If Parameter.ObjectIdentifier <> "" Then
                                    sReservedValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                Else
                                    sReservedValue = Parameter.Value
                                End If

                            Case "DateTime"

                                If Parameter.ObjectIdentifier <> "" Then
                                    sReservedValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                                Else
                                    sReservedValue = Parameter.Value
                                End If

                            Case Else
                                sReservedValue = Parameter.Value

                        End Select

                    End If
                End If

                ' A reserved-word value goes into the combo with surrounding spaces, quotes and #
                ' removed from both ends. For example, " #'ABC'# " becomes ABC, and the
                ' reserved-word mode is set. Any other value goes into the DateEdit, and date mode
                ' is set.
                If IsDateReservedWordValue(sReservedValue) Then
                    ParameterComboBox.EditValue = sReservedValue.Trim.Trim("'"c, "#"c)
                    SetDateReservedEditorMode(DatePanelControl, ReservedWordValueMode)
                Else
                    ParameterTextBox.EditValue = sReservedValue
                    SetDateReservedEditorMode(DatePanelControl, DateValueMode)
                End If

                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Name.Replace("?", "")
                    Else
                        ParameterLabel.Text = Parameter.Name.Replace("?", "")
                    End If
                Else
                    If Parameter.Required Then
                        ParameterLabel.Text = "*" & Parameter.Description
                    Else
                        ParameterLabel.Text = Parameter.Description
                    End If
                End If

                ' The page edge moves to the panel's bottom. On an empty page with heightscale 1,
                ' that is 20 + 28 = 48.
                PageInfo.ControlsAdded = DatePanelControl.Location.Y + DatePanelControl.Height

        End Select

    End Sub

End Class
