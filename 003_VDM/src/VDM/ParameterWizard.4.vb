' Builds the input controls for one report parameter on a wizard page, choosing the editor by
' Parameter.Type: a combo box, a text box, a memo with a "..." button, a list or file picker made
' of a grid, text box, list box and buttons, or a date editor. Each branch seeds its editor from
' the saved Value, PreviousVariableItem, a dynamic default or DefaultValue, and dynamic parameters
' run their DynamicQuery on a connection chosen in _ConnectionList. Controls stack down the page:
' WizardPageInfo.ControlsAdded holds the bottom edge of the last editor, the next parameter is
' placed below it, and the first control on an empty page is also added to objparameterpagelist.
' The FirstLoad field is set once a query has returned and is shared across calls, so later
' queries observe DatabaseSettings.QueryDelay. Option Compare Text makes every = and Select Case
' string test below case-insensitive, including the Type names, the DataType names and the view
' file names.
Option Compare Text

#Region " Imports "

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraWizard
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid

#End Region

Namespace VDM
Partial Public Class ParameterWizard
    Inherits XtraForm

#Region " Methods "

    ''' <summary>
    ''' Adds the editor and caption for Parameter to NewPage and then moves the page's ControlsAdded
    ''' to the new editor's bottom edge, so calling it for several parameters on the same page
    ''' stacks them from top to bottom. A Type that matches none of the five branches adds nothing
    ''' and leaves ControlsAdded as it was. Failures inside the dynamic query parts are caught and
    ''' logged, and the editor keeps whatever value and items it had already received.
    ''' </summary>
    Private Sub AddRealParameterPage(ByVal Parameter As ViewParameter, ByVal NewPage As WizardPage)

        'add realparameter page
        Dim pagecontrolsadded As Boolean = True

        ' Combo box branch: the editor takes a free value plus dropdown items, which come from
        ' ValueList for static parameters or from the first column of the DynamicQuery result for
        ' dynamic ones.
        If Parameter.Type = "ZENTERIXReportParameter" Then
            '******** comboboxedit ******

            Dim cbe As New ComboBoxEdit
            Dim lbe As New LabelControl
            ' GetWizardPageInfo returns the layout record of this page; the code below treats a
            ' ControlsAdded of 0 as an empty page and any other value as the Y of the previous
            ' editor's bottom edge.
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)

            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)
            controlholder.Controls.Add(cbe)
            controlholder.Controls.Add(lbe)
            ' The control is named after the parameter with the "(Required)" marker removed, so
            ' "Region(Required)" becomes "Region". String.Replace is case-sensitive and is not
            ' affected by Option Compare Text, so a marker written in another case stays in the
            ' name.
            cbe.Name = Parameter.Name.Replace("(Required)", "")
            ' Editor and label both take three quarters of the wizard width. With
            ' WizardControl1.Width = 800 this is 800 - 200 = 600, and the centred X below is 400 -
            ' 300 = 100. The Double results are rounded when they are stored in the Integer Width
            ' and Point values.
            cbe.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            lbe.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            'check the controls added of the info
            If pageinfo.ControlsAdded > 0 Then
                cbe.Location = New Point(WizardControl1.Width / 2 - cbe.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
                lbe.Location = New Point(WizardControl1.Width / 2 - cbe.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
            Else
                cbe.Location = New Point(WizardControl1.Width / 2 - cbe.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded)
                lbe.Location = New Point(WizardControl1.Width / 2 - cbe.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded)
                ' Only the first control of a page is recorded in objparameterpagelist, because
                ' this Else runs only while ControlsAdded is still 0.
                objparameterpagelist.Add(cbe)
            End If

            ' A Value equal to DefaultQueryValue counts as no saved value, so the default logic
            ' below runs instead of showing it. The assignment clears Parameter.Value on the
            ' parameter object itself, not only in the editor, so later readers of the parameter
            ' also see it empty.
            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            ' Default path: taken when there is no saved Value and the parameter is not a variable
            ' filter. When VariableFilter is set the Else below is used even if Value is empty, so
            ' the previously chosen item can win over DefaultValue.
            If Parameter.Value = "" And Parameter.VariableFilter = False Then

                'checking if the parameter is a dynamic default value
                If Parameter.DynamicDefaultValue Then
                    ' GetAdvParameterDefaultValue can return several values; a single-value editor
                    ' shows only the first one, and an empty list leaves EditValue untouched.
                    Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                    If GetDefault.Count > 0 Then
                        cbe.EditValue = GetDefault(0)
                    End If
                Else

                    'split the default by reserved words
                    Dim ReserveWords As New ReservedParameterList
                    Dim CheckForDefault As Boolean

                    ' Each reserved word is used as a regular expression against DefaultValue, in
                    ' list order. The first word that matches decides the default, and Exit For
                    ' leaves both the Do loop and the For loop. DefaultValue is not reassigned
                    ' inside the loop, so a successful match always exits on the first pass.
                    For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                        ' Regex.Match returns Match.Empty when nothing matches, so this condition
                        ' works as the success test; the match is run again on the next line to
                        ' read the matched text.
                        Do While Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                            Dim temp As Match = Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                            If temp.Success = True Then

                                ' CheckObjectIdentifier receives the reserved word, the matched
                                ' text, the parameter and the whole DefaultValue and returns the
                                ' expanded text; CheckButtonRunForDefault then processes that
                                ' result with the same word and parameter before it becomes the
                                ' editor value.
                                Dim Res As String = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, Parameter.DefaultValue, True).Replace("(Required)", "")
                                Res = CheckButtonRunForDefault(Res.Replace("(Required)", ""), ReserveWords.ReservedWords(i), Parameter)
                                cbe.EditValue = Res

                                CheckForDefault = True
                                Exit For
                            End If
                        Loop
                    Next

                    ' No reserved word matched, so the literal DefaultValue is shown unchanged; an
                    ' empty DefaultValue gives an empty editor.
                    If CheckForDefault = False Then
                        cbe.EditValue = Parameter.DefaultValue
                    End If
                End If
            Else
                'if the parameter value = PreviousVariableItem
                If Parameter.VariableFilter = True Then
                    ' Variable filters prefer the item chosen last time. Only when that is empty
                    ' do they fall back to a dynamic default or to the raw DefaultValue, and on
                    ' this path DefaultValue is not searched for reserved words.
                    If Parameter.PreviousVariableItem <> "" Then
                        cbe.EditValue = Parameter.PreviousVariableItem
                    Else
                        'checking if the parameter is a dynamic default value
                        If Parameter.DynamicDefaultValue Then
                            Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                            If GetDefault.Count > 0 Then
                                cbe.EditValue = GetDefault(0)
                            End If
                        Else
                            cbe.EditValue = Parameter.DefaultValue
                        End If
                    End If

                Else
                    ' A saved Value is shown as it is, except that for the "SQL Query" and "Date"
                    ' data types every occurrence of ObjectIdentifier is removed first; with
                    ' ObjectIdentifier "#" and Value "#North#" the editor shows "North". The empty
                    ' check matters because String.Replace throws when asked to replace an empty
                    ' string.
                    Select Case Parameter.DataType
                        Case "String"
                            cbe.EditValue = Parameter.Value
                        Case "SQL Query"
                            If Parameter.ObjectIdentifier <> "" Then
                                cbe.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                cbe.EditValue = Parameter.Value
                            End If
                        Case "Date"
                            If Parameter.ObjectIdentifier <> "" Then
                                cbe.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                cbe.EditValue = Parameter.Value
                            End If
                        Case Else
                            cbe.EditValue = Parameter.Value
                    End Select

                End If
            End If

            ' Caption: Description when it is set, otherwise the name without "(Required)", and
            ' required parameters get a "* " prefix. A parameter named "Region(Required)" with no
            ' description and Required set reads "* Region".
            If Parameter.Description = "" Then
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Name.Replace("(Required)", "")
                Else
                    lbe.Text = Parameter.Name.Replace("(Required)", "")
                End If
            Else
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Description
                Else
                    lbe.Text = Parameter.Description
                End If
            End If

            ' Static parameters list each ValueList value in order. Adding items does not change
            ' the EditValue chosen above, so a default that is not among the items is still shown.
            If Not Parameter.Dynamic Then

                For valueitem As Integer = 0 To Parameter.ValueList.Count - 1
                    cbe.Properties.Items.Add(Parameter.ValueList(valueitem).Value)
                Next
            Else
                If Parameter.Dynamic = True Then

                    Dim CS As ConnectionSchema

                    ' The progress panel is shown only while the form is visible; otherwise the
                    ' handle stays Nothing, and CloseProgressPanel receives it in the Finally in
                    ' both cases.
                    Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing

                    Try

                        If Me.Visible Then
                            SplashScreenHandler = ShowProgressPanel()
                        End If

                        ' In a view-of-views run the connection comes from VoV.ViewConnectionList,
                        ' whose entries are split on "||" into a view file name and a connection
                        ' name. For every job that has a parameter with this name, the entry for
                        ' that job's view file is selected, being added and opened first when
                        ' _ConnectionList lacks it. The loop over jobs is not left early, so when
                        ' several jobs share the parameter the last one with an entry decides.
                        If VDMForm.IsVoV Then
                            For i As Integer = 0 To VDMForm.VoV.VoVJobs.Count - 1
                                For j As Integer = 0 To VDMForm.VoV.VoVJobs(i).Parameters.Count - 1
                                    If VDMForm.VoV.VoVJobs(i).Parameters(j).Name = Parameter.Name Then
                                        For k As Integer = 0 To VDMForm.VoV.ViewConnectionList.Count - 1
                                            ' Example: the entry "Orders.view||Main" matches a job
                                            ' whose ViewName has the file name Orders.view and
                                            ' selects the connection Main; Path.GetFileName drops
                                            ' any folder part of ViewName before the comparison.
                                            Dim ConnDetails() As String = Split(VDMForm.VoV.ViewConnectionList(k), "||")
                                            If ConnDetails(0) = Path.GetFileName(VDMForm.VoV.VoVJobs(i).ViewName) Then
                                                If _ConnectionList.Exists(ConnDetails(1)) Then
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                Else
                                                    _ConnectionList.AddConnection(ConnDetails(1))
                                                    _ConnectionList.OpenConnection(ConnDetails(1))
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        ' Leaves the parameter loop of this job once the name has
                                        ' matched, whether or not a connection entry was found for
                                        ' it.
                                        Exit For
                                    End If
                                Next
                            Next

                        End If

                        ' Outside view-of-views runs, or when no entry matched, this takes
                        ' whatever connection _ConnectionList already had selected.
                        CS = _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection)

                        Dim DynamicQuery As String = Parameter.DynamicQuery
                        'split the DynamicQuery by reserved word
                        Dim ReserveWords As New ReservedParameterList

                        ' Expands reserved words in the query text. The Do loop repeats while the
                        ' word still matches, reassigning DynamicQuery each time, so it depends on
                        ' CheckObjectIdentifier replacing the matched text. Unlike the
                        ' default-value loop it does not stop at the first word, so every word in
                        ' the list is processed against the query.
                        For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                            Do While Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim temp As Match = Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                                If temp.Success = True Then
                                    DynamicQuery = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, DynamicQuery, True)
                                End If
                            Loop
                        Next

                        ' UpdateParameterQuery receives the expanded query before it is logged and
                        ' run. The log holds the final text after an "Extra Codes:" heading,
                        ' unless CurrentReport.RedactQuery replaces the query with a fixed
                        ' placeholder.
                        DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery)
                        Dim DynamicQueryText As String = "Extra Codes: " & vbCrLf & DynamicQuery
                        If CurrentReport.RedactQuery Then DynamicQueryText = "Extra Codes: " & vbCrLf & "Redacted*****"

                        LogMessage(LogFile, CurrentReport.ViewName, DynamicQueryText, False, "", "VDMFrame", 27273, CS)

                        Dim value As New DataTable
                        ' Delayed load: once FirstLoad has been set by an earlier query, every
                        ' further query first waits QueryDelay seconds on the calling thread, so 3
                        ' gives Thread.Sleep(3000). A closed connection is reopened and listed in
                        ' ConnectionsInSearch while it fills; the Finally removes it from that
                        ' list and logs the run even when FillDetail throws.
                        If DatabaseSettings.QueryDelay > 0 AndAlso FirstLoad Then
                            Thread.Sleep(DatabaseSettings.QueryDelay * 1000)

                            'Check if the connection is closed
                            If _ConnectionList.Closed(CS.ConnectionName) Then
                                _ConnectionList.ReOpenConnection(CS.ConnectionName)
                                _ConnectionList.ConnectionsInSearch.Add(CS)
                            End If

                            Try
                                CS.FillDetail(value, DynamicQuery)
                            Finally
                                CS.DConnection.Connection.State()
                                _ConnectionList.ConnectionsInSearch.Remove(CS)
                                LogMessage(LogFile, CurrentReport.ViewName, "Running: " & CS.ConnectionName, False, "", "VDMFrame", 27893, CS)
                            End Try
                            'end delayed load

                        Else
                            CS.FillDetail(value, DynamicQuery)
                        End If

                        'check if Columns also has value

                        If value.Columns.Count = 0 Then value = CS.Result.Copy
                        ' When FillDetail left the local table without columns, the line above
                        ' switches to a copy of CS.Result, so renaming and sorting here do not
                        ' change the schema's own result. FirstLoad is set only after a fill that
                        ' did not throw, so a failed first query does not trigger the delay for
                        ' the next one.
                        FirstLoad = True
                        ' The first column is renamed "Item" whatever the query called it, so the
                        ' sort below can use that name. A result with no columns at all throws
                        ' here and ends in the Catch, leaving the dropdown empty.
                        value.Columns(0).ColumnName = "Item"

                        ' Contains is case-sensitive, hence ToUpper: a query written with "order
                        ' by" keeps the database order, and any other query is sorted by Item
                        ' through the DefaultView. The test reads the original DynamicQuery, not
                        ' the expanded text.
                        If Not Parameter.DynamicQuery.ToUpper.Contains("ORDER BY") Then
                            'now sort the DV
                            value.DefaultView.Sort = "Item"
                        End If

                        'convert dv to table
                        value = value.DefaultView.ToTable

                        ' After ToTable the rows are in view order, so the dropdown lists them
                        ' sorted. Each first cell is turned into text, and a DBNull cell becomes
                        ' an empty item.
                        For Each row As DataRow In value.Rows
                            cbe.Properties.Items.Add(row(0).ToString)
                        Next

                    Catch ex As Exception
                        ' Any failure in connection choice, query preparation or fill is logged
                        ' with the connection selected at that moment, and the dropdown keeps the
                        ' items added before the error.
                        LogMessage(LogFile, CurrentReport.ViewName, "EVx Error: " & ex.Message, False, "", "VDMFrame", 28893, _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection))
                    Finally
                        CloseProgressPanel(SplashScreenHandler)
                    End Try

                End If
            End If
            ' The editor's bottom edge becomes the page's new layout cursor, so the next
            ' parameter's label starts 10*RatioFactor below it.
            pageinfo.ControlsAdded = cbe.Location.Y + cbe.Height

        ElseIf Parameter.Type = "ZENTERIXStringParameter" Then
            ' Text box branch: placement, caption and default rules match the combo box, but a
            ' dynamic query does not fill a dropdown; its first row can only seed an editor that
            ' is still empty.
            Dim txt As New DevExpress.XtraEditors.TextEdit
            Dim lbe As New LabelControl
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)

            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)
            controlholder.Controls.Add(txt)
            controlholder.Controls.Add(lbe)
            txt.Name = Parameter.Name.Replace("(Required)", "")
            txt.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            lbe.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            'check the controls added of the info
            If pageinfo.ControlsAdded > 0 Then
                ' Same stacking as the combo box: the label sits 15*RatioFactor above the text
                ' box, and both shift by ControlsAdded plus a gap once the page already holds a
                ' control.
                txt.Location = New Point(WizardControl1.Width / 2 - txt.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
                lbe.Location = New Point(WizardControl1.Width / 2 - txt.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
            Else
                txt.Location = New Point(WizardControl1.Width / 2 - txt.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded)
                lbe.Location = New Point(WizardControl1.Width / 2 - txt.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded)
                objparameterpagelist.Add(txt)
            End If

            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            ' Default and saved-value handling mirror the combo branch step by step, with the text
            ' box as the target.
            If Parameter.Value = "" And Parameter.VariableFilter = False Then

                'checking if the parameter is a dynamic default value
                If Parameter.DynamicDefaultValue Then
                    Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                    If GetDefault.Count > 0 Then
                        txt.EditValue = GetDefault(0)
                    End If
                Else

                    'split the default by reserved words
                    Dim ReserveWords As New ReservedParameterList
                    Dim CheckForDefault As Boolean

                    ' Reserved-word expansion of DefaultValue as in the combo branch: the first
                    ' word in list order that matches sets the text and ends the search, with both
                    ' CheckObjectIdentifier and CheckButtonRunForDefault applied.
                    For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                        Do While Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                            Dim temp As Match = Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                            If temp.Success = True Then

                                Dim Res As String = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, Parameter.DefaultValue, True).Replace("(Required)", "")
                                Res = CheckButtonRunForDefault(Res.Replace("(Required)", ""), ReserveWords.ReservedWords(i), Parameter)
                                txt.EditValue = Res

                                CheckForDefault = True
                                Exit For
                            End If
                        Loop
                    Next

                    If CheckForDefault = False Then
                        txt.EditValue = Parameter.DefaultValue
                    End If
                End If
            Else
                'if the parameter value = PreviousVariableItem
                If Parameter.VariableFilter = True Then
                    If Parameter.PreviousVariableItem <> "" Then
                        txt.EditValue = Parameter.PreviousVariableItem
                    Else
                        'checking if the parameter is a dynamic default value
                        If Parameter.DynamicDefaultValue Then
                            Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                            If GetDefault.Count > 0 Then
                                txt.EditValue = GetDefault(0)
                            End If
                        Else
                            txt.EditValue = Parameter.DefaultValue
                        End If
                    End If

                Else
                    Select Case Parameter.DataType
                        Case "String"
                            txt.EditValue = Parameter.Value
                        Case "SQL Query"
                            If Parameter.ObjectIdentifier <> "" Then
                                txt.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                txt.EditValue = Parameter.Value
                            End If
                        Case "Date"
                            If Parameter.ObjectIdentifier <> "" Then
                                txt.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                txt.EditValue = Parameter.Value
                            End If
                        Case Else
                            txt.EditValue = Parameter.Value
                    End Select

                End If
            End If

            If Parameter.Description = "" Then
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Name.Replace("(Required)", "")
                Else
                    lbe.Text = Parameter.Name.Replace("(Required)", "")
                End If
            Else
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Description
                Else
                    lbe.Text = Parameter.Description
                End If
            End If

            ' Static text parameters need no query, so the False case does nothing; only dynamic
            ' ones go on to select a connection and run DynamicQuery.
            Select Case Parameter.Dynamic
                Case False
                Case True
                    Dim CS As ConnectionSchema

                    Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing

                    Try

                        If Me.Visible Then
                            SplashScreenHandler = ShowProgressPanel()
                        End If

                        ' Connection choice for view-of-views runs follows the combo branch,
                        ' including the rule that the last matching job decides.
                        If VDMForm.IsVoV Then
                            For i As Integer = 0 To VDMForm.VoV.VoVJobs.Count - 1
                                For j As Integer = 0 To VDMForm.VoV.VoVJobs(i).Parameters.Count - 1
                                    If VDMForm.VoV.VoVJobs(i).Parameters(j).Name = Parameter.Name Then
                                        For k As Integer = 0 To VDMForm.VoV.ViewConnectionList.Count - 1
                                            Dim ConnDetails() As String = Split(VDMForm.VoV.ViewConnectionList(k), "||")
                                            If ConnDetails(0) = Path.GetFileName(VDMForm.VoV.VoVJobs(i).ViewName) Then
                                                If _ConnectionList.Exists(ConnDetails(1)) Then
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                Else
                                                    _ConnectionList.AddConnection(ConnDetails(1))
                                                    _ConnectionList.OpenConnection(ConnDetails(1))
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                            Next

                        End If
                        CS = _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection)

                        ' Reserved words are expanded throughout the query before
                        ' UpdateParameterQuery, and the logged text is redacted under the same
                        ' setting as for the combo box.
                        Dim DynamicQuery As String = Parameter.DynamicQuery
                        'split the DynamicQuery by reserved word
                        Dim ReserveWords As New ReservedParameterList

                        For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                            Do While Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim temp As Match = Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                                If temp.Success = True Then
                                    DynamicQuery = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, DynamicQuery, True)
                                End If
                            Loop
                        Next

                        DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery)
                        Dim DynamicQueryText As String = "Extra Codes: " & vbCrLf & DynamicQuery
                        If CurrentReport.RedactQuery Then DynamicQueryText = "Extra Codes: " & vbCrLf & "Redacted*****"

                        LogMessage(LogFile, CurrentReport.ViewName, DynamicQueryText, False, "", "VDMFrame", 27273, CS)

                        Dim value As New DataTable
                        ' The delayed-load wait and reopen apply here too, so a dynamic text
                        ' parameter also pauses QueryDelay seconds whenever an earlier query has
                        ' already set FirstLoad.
                        If DatabaseSettings.QueryDelay > 0 AndAlso FirstLoad Then
                            Thread.Sleep(DatabaseSettings.QueryDelay * 1000)

                            'Check if the connection is closed
                            If _ConnectionList.Closed(CS.ConnectionName) Then
                                _ConnectionList.ReOpenConnection(CS.ConnectionName)
                                _ConnectionList.ConnectionsInSearch.Add(CS)
                            End If

                            Try
                                CS.FillDetail(value, DynamicQuery)
                            Finally
                                CS.DConnection.Connection.State()
                                _ConnectionList.ConnectionsInSearch.Remove(CS)
                                LogMessage(LogFile, CurrentReport.ViewName, "Running: " & CS.ConnectionName, False, "", "VDMFrame", 27893, CS)
                            End Try
                            'end delayed load

                        Else
                            CS.FillDetail(value, DynamicQuery)
                        End If

                        'check if Columns also has value

                        If value.Columns.Count = 0 Then value = CS.Result.Copy
                        ' As in the combo branch, the first column becomes "Item" and rows are
                        ' sorted unless the query has its own ORDER BY; below, only row 0, column
                        ' 0 of the result is read.
                        FirstLoad = True
                        value.Columns(0).ColumnName = "Item"

                        If Not Parameter.DynamicQuery.ToUpper.Contains("ORDER BY") Then
                            'now sort the DV
                            value.DefaultView.Sort = "Item"
                        End If

                        'convert dv to table
                        value = value.DefaultView.ToTable

                        'for default: use the first value returned by the query
                        If value.Rows.Count > 0 Then
                            ' The first query row fills the editor only when DefaultValue is
                            ' empty and nothing was set above from Value, PreviousVariableItem or
                            ' a dynamic default. With zero rows the earlier value stays.
                            If Parameter.DefaultValue = "" AndAlso Convert.ToString(txt.EditValue) = "" Then
                                ' Example: with DefaultValue empty and nothing set earlier, a
                                ' result whose first sorted Item is "A01" makes "A01" the initial
                                ' text.
                                txt.EditValue = value.Rows(0).Item(0).ToString
                            End If
                        End If

                    Catch ex As Exception
                        ' A failure here leaves the text box with the value chosen by the default
                        ' logic above and writes the message to the log.
                        LogMessage(LogFile, CurrentReport.ViewName, "EVx Error: " & ex.Message, False, "", "VDMFrame", 28893, _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection))
                    Finally
                        CloseProgressPanel(SplashScreenHandler)
                    End Try

            End Select

            If Parameter.Description = "" Then
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Name.Replace("(Required)", "")
                Else
                    lbe.Text = Parameter.Name.Replace("(Required)", "")
                End If
            Else
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Description
                Else
                    lbe.Text = Parameter.Description
                End If
            End If
            ' Bottom edge of the text box becomes the page's ControlsAdded for the next parameter.
            pageinfo.ControlsAdded = txt.Location.Y + txt.Height
        ElseIf Parameter.Type = "ZENTERIXMemoParameter" Then
            ' Memo branch: a multi-line editor shown one text box high, with a "..." button on its
            ' right wired to CmdButton_Click. Unlike the combo and text branches it runs no query
            ' and does not expand reserved words in DefaultValue.
            Dim memo As New DevExpress.XtraEditors.MemoEdit
            Dim lbe As New LabelControl
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)

            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)

            ' A TextEdit that is never added to the page supplies the default single-line height,
            ' so the memo and its button match the other editors' height.
            Dim txtrecord As New TextEdit
            memo.Height = txtrecord.Height

            controlholder.Controls.Add(memo)
            controlholder.Controls.Add(lbe)

            Dim cmdbutton As New SimpleButton()
            cmdbutton.Width = 30
            cmdbutton.Height = memo.Height
            cmdbutton.Text = "..."
            controlholder.Controls.Add(cmdbutton)
            memo.Name = Parameter.Name.Replace("(Required)", "")
            ' The button is named "cmd_" plus the memo's name, so memo "Notes" gets button
            ' "cmd_Notes", which ties the pair together by name.
            cmdbutton.Name = "cmd_" & memo.Name
            memo.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            lbe.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            'check the controls added of the info
            If pageinfo.ControlsAdded > 0 Then
                memo.Location = New Point(WizardControl1.Width / 2 - memo.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
                lbe.Location = New Point(WizardControl1.Width / 2 - memo.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
            Else
                memo.Location = New Point(WizardControl1.Width / 2 - memo.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded)
                lbe.Location = New Point(WizardControl1.Width / 2 - memo.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded)
                objparameterpagelist.Add(memo)
            End If


            ' Centring uses the full three-quarter width; the memo is then narrowed by 40 pixels
            ' so the button fits on its right. With Width 800 the memo spans X 100 to 660, and the
            ' button, placed at 800 - 125, spans 675 to 705 at the memo's top.
            memo.Width = memo.Width - 40
            cmdbutton.Top = memo.Top
            cmdbutton.Left = WizardControl1.Width - 125
            AddHandler cmdbutton.Click, AddressOf CmdButton_Click

            ' Defaults here are the first dynamic default or the raw DefaultValue; reserved words
            ' inside DefaultValue are shown exactly as written.
            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            If Parameter.Value = "" And Parameter.VariableFilter = False Then

                'checking if the parameter is a dynamic default value
                If Parameter.DynamicDefaultValue Then
                    Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                    If GetDefault.Count > 0 Then
                        memo.EditValue = GetDefault(0)
                    End If
                Else
                    memo.EditValue = Parameter.DefaultValue
                End If
            Else
                'if the parameter value = PreviousVariableItem
                If Parameter.VariableFilter = True Then
                    If Parameter.PreviousVariableItem <> "" Then
                        memo.EditValue = Parameter.PreviousVariableItem
                    Else
                        'checking if the parameter is a dynamic default value
                        If Parameter.DynamicDefaultValue Then
                            Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                            If GetDefault.Count > 0 Then
                                memo.EditValue = GetDefault(0)
                            End If
                        Else
                            memo.EditValue = Parameter.DefaultValue
                        End If
                    End If

                Else
                    ' Saved values follow the same DataType rule as the other single-value
                    ' editors, removing ObjectIdentifier only for "SQL Query" and "Date".
                    Select Case Parameter.DataType
                        Case "String"
                            memo.EditValue = Parameter.Value
                        Case "SQL Query"
                            If Parameter.ObjectIdentifier <> "" Then
                                memo.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                memo.EditValue = Parameter.Value
                            End If
                        Case "Date"
                            If Parameter.ObjectIdentifier <> "" Then
                                memo.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                memo.EditValue = Parameter.Value
                            End If
                        Case Else
                            memo.EditValue = Parameter.Value
                    End Select

                End If
            End If
            If Parameter.Description = "" Then
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Name.Replace("(Required)", "")
                Else
                    lbe.Text = Parameter.Name.Replace("(Required)", "")
                End If
            Else
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Description
                Else
                    lbe.Text = Parameter.Description
                End If
            End If
            ' The memo's bottom edge becomes ControlsAdded; the button shares the memo's top and
            ' height, so it does not extend below that edge.
            pageinfo.ControlsAdded = memo.Location.Y + memo.Height

        ElseIf Parameter.Type = "ZENTERIXListParameter" Then
            ' List branch: a captioned GroupControl holds a source grid on the left, a text box
            ' and add button above it, a list box of chosen values on the right and four buttons
            ' in the middle column. The group box is the page's stacked control, so ControlsAdded
            ' moves by its whole height.
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)
            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)

            Dim gc As New GroupControl

            ' The group takes three quarters of the wizard width and half its height; an 800 by
            ' 600 wizard gives a 600 by 300 group.
            gc.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            gc.Height = WizardControl1.Height / 2
            gc.ShowCaption = True
            gc.Name = Parameter.Name.Replace("(Required)", "")
            With gc
                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        .Text = "* " & Parameter.Name.Replace("(Required)", "")
                    Else
                        .Text = Parameter.Name.Replace("(Required)", "")
                    End If
                Else
                    If Parameter.Required Then
                        .Text = "* " & Parameter.Description
                    Else
                        .Text = Parameter.Description
                    End If
                End If
            End With
            controlholder.Controls.Add(gc)

            If pageinfo.ControlsAdded > 0 Then
                ' The group's caption carries the text that other branches show in a separate
                ' label, so it starts higher: 1*RatioFactor on an empty page, otherwise
                ' ControlsAdded plus 6*RatioFactor.
                gc.Location = New Point(WizardControl1.Width / 2 - gc.Width / 2, (1) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
            Else
                gc.Location = New Point(WizardControl1.Width / 2 - gc.Width / 2, (1) * RatioFactor)
                objparameterpagelist.Add(gc)
            End If

            ' The grid shows the available values through a GridView that allows selecting several
            ' rows but no editing, grouping, column moving or row deletion, and hides grid lines,
            ' indicator and group panel.
            Dim GV As New GridControl
            Dim VGV As New DevExpress.XtraGrid.Views.Grid.GridView(GV)

            GV.MainView = VGV
            VGV.OptionsView.ShowHorizontalLines = DefaultBoolean.False
            VGV.OptionsView.ShowVerticalLines = DefaultBoolean.False
            VGV.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
            VGV.OptionsView.ShowGroupedColumns = False
            VGV.OptionsView.ShowGroupPanel = False
            VGV.OptionsView.ShowIndicator = False
            VGV.OptionsSelection.MultiSelect = True

            VGV.OptionsCustomization.AllowColumnMoving = False
            VGV.OptionsCustomization.AllowGroup = False

            VGV.OptionsBehavior.AllowAddRows = DefaultBoolean.True
            VGV.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
            VGV.OptionsBehavior.Editable = False


            gc.Controls.Add(GV)

            ' Grid width is a fixed share of the wizard width, 800 / 3.25 ≈ 246, the same as the
            ' list box. Its height is 600 / 2.35 ≈ 255 less 25*RatioFactor, leaving room for the
            ' text box that sits above it in the same band.
            GV.Width = WizardControl1.Width / (3.25)
            GV.Height = (WizardControl1.Height / 2.35) - (25) * RatioFactor
            GV.Name = "gv_"

            'load list
            Select Case Parameter.Dynamic
                ' Static lists become a two-column table, Item and Description, with one row per
                ' ValueList entry in list order.
                Case False
                    Dim VDT As New DataTable

                    VDT.Columns.Add("Item")
                    VDT.Columns.Add("Description")

                    For valueitem As Integer = 0 To Parameter.ValueList.Count - 1

                        Dim dr1 As DataRow
                        dr1 = VDT.NewRow()
                        dr1(0) = Parameter.ValueList(valueitem).Value
                        dr1(1) = Parameter.ValueList(valueitem).Description
                        VDT.Rows.Add(dr1)

                    Next

                    GV.DataSource = VDT

                ' Dynamic lists follow the combo branch's query path: progress panel, connection
                ' choice, reserved-word expansion, UpdateParameterQuery, logged or redacted text,
                ' optional delay and fill.
                Case True
                    Dim CS As ConnectionSchema

                    Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing

                    Try

                        If Me.Visible Then
                            SplashScreenHandler = ShowProgressPanel()
                        End If

                        ' ConnectionFound stops the loop over jobs at the first job that has a
                        ' matching connection entry, so in this branch the first such job decides
                        ' rather than the last.
                        Dim ConnectionFound As Boolean

                        If VDMForm.IsVoV Then
                            For i As Integer = 0 To VDMForm.VoV.VoVJobs.Count - 1
                                For j As Integer = 0 To VDMForm.VoV.VoVJobs(i).Parameters.Count - 1
                                    If VDMForm.VoV.VoVJobs(i).Parameters(j).Name = Parameter.Name Then
                                        For k As Integer = 0 To VDMForm.VoV.ViewConnectionList.Count - 1
                                            Dim ConnDetails() As String = Split(VDMForm.VoV.ViewConnectionList(k), "||")
                                            If ConnDetails(0) = Path.GetFileName(VDMForm.VoV.VoVJobs(i).ViewName) Then
                                                ConnectionFound = True
                                                If _ConnectionList.Exists(ConnDetails(1)) Then
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                Else
                                                    _ConnectionList.AddConnection(ConnDetails(1))
                                                    _ConnectionList.OpenConnection(ConnDetails(1))
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                                If ConnectionFound Then
                                    Exit For
                                End If
                            Next

                        End If

                        CS = _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection)

                        Dim DynamicQuery As String = Parameter.DynamicQuery

                        'split the DynamicQuery by reserved word
                        Dim ReserveWords As New ReservedParameterList

                        For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                            Do While Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim temp As Match = Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                                If temp.Success = True Then
                                    DynamicQuery = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, DynamicQuery, True)
                                End If
                            Loop
                        Next

                        DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery)
                        Dim DynamicQueryText As String = "Extra Codes: " & vbCrLf & DynamicQuery
                        If CurrentReport.RedactQuery Then DynamicQueryText = "Extra Codes: " & vbCrLf & "Redacted*****"

                        LogMessage(LogFile, CurrentReport.ViewName, DynamicQueryText, False, "", "VDMFrame", 27274, CS)

                        Dim value As New DataTable
                        If DatabaseSettings.QueryDelay > 0 AndAlso FirstLoad Then
                            Thread.Sleep(DatabaseSettings.QueryDelay * 1000)

                            'Check if the connection is closed
                            If _ConnectionList.Closed(CS.ConnectionName) Then
                                _ConnectionList.ReOpenConnection(CS.ConnectionName)
                                _ConnectionList.ConnectionsInSearch.Add(CS)
                            End If

                            Try
                                CS.FillDetail(value, DynamicQuery)
                            Finally
                                CS.DConnection.Connection.State()
                                _ConnectionList.ConnectionsInSearch.Remove(CS)
                                LogMessage(LogFile, CurrentReport.ViewName, "Running: " & CS.ConnectionName, False, "", "VDMFrame", 27895, CS)
                            End Try
                            'end delayed load

                        Else
                            CS.FillDetail(value, DynamicQuery)
                        End If

                        'check if Columns also has value

                        If value.Columns.Count = 0 Then value = CS.Result.Copy

                        FirstLoad = True

                        ' The renaming to "Item" happens only when the query has no ORDER BY, so
                        ' an ordered query keeps its own first column name in the grid. Both cases
                        ' then copy the view into a new table.
                        If Parameter.DynamicQuery.ToUpper.Contains("ORDER BY") Then
                        Else
                            value.Columns(0).ColumnName = "Item"
                            'now sort the DV
                            value.DefaultView.Sort = "Item"
                        End If
                        'convert dv to table
                        value = value.DefaultView.ToTable

                        ' The grid is bound to the new table; after any failure above it keeps no
                        ' data source and the error goes to the log.
                        GV.DataSource = value

                    Catch ex As Exception
                        LogMessage(LogFile, CurrentReport.ViewName, "EVx Error: " & ex.Message, False, "", "VDMFrame", 28894, _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection))
                    Finally
                        CloseProgressPanel(SplashScreenHandler)
                    End Try


            End Select

            AddHandler GV.MouseDoubleClick, AddressOf DoubleClick_Click


            Dim TE As New TextEdit
            gc.Controls.Add(TE)
            ' The text box sits at the top of a band of height WizardControl1.Height / 2.35
            ' centred in the group: with a 600-high wizard and RatioFactor 1, Y = 150 - 127.7 + 5
            ' ≈ 27. It shares the grid's width and left edge.
            TE.Location = New Point((20) * TextBoxWidthFactor, (gc.Height / 2) - (WizardControl1.Height / 2.35) / 2 + (5) * RatioFactor)
            TE.Width = GV.Width
            TE.Name = "TE_"
            AddHandler TE.KeyPress, AddressOf NumericOnly_KeyPress
            AddHandler TE.KeyDown, AddressOf GV_KeyDown

            'Adding an image icon to textbox from DX
            Dim Cmd_Add As New SimpleButton
            ' The add button sits in the group's middle column at the text box's Y, showing image
            ' 4 of SVGParametersImageCollection at 18 by 18, and its clicks go to AddCommand.
            Cmd_Add.ImageOptions.SvgImage = SVGParametersImageCollection(4)
            Cmd_Add.ImageOptions.SvgImageSize = New Drawing.Size(18, 18)

            gc.Controls.Add(Cmd_Add)
            Cmd_Add.Width = (24) * TextBoxWidthFactor
            Cmd_Add.Height = (20) * RatioFactor
            Cmd_Add.Location = New Point(gc.Width / 2 - Cmd_Add.Width / 2, TE.Location.Y)
            AddHandler Cmd_Add.Click, AddressOf AddCommand


            ' The grid starts 5*RatioFactor below the text box; when the text box is
            ' 20*RatioFactor high, that gap and the text box use up the 25*RatioFactor cut from
            ' the grid height, so the grid ends at the bottom of the band.
            GV.Location = New Point((20) * TextBoxWidthFactor, TE.Location.Y + TE.Height + (5) * RatioFactor)
            'now add the listbox
            Dim LB As New ListBoxControl()
            gc.Controls.Add(LB)

            LB.Width = WizardControl1.Width / (3.25)
            LB.Height = WizardControl1.Height / 2.35

            ' The list box fills the band on the right: X is the group width minus its own width
            ' minus 20*TextBoxWidthFactor, so 600 - 246 - 20 = 334, and Y is centred in the group,
            ' about the text box's Y.
            LB.Location = New Point((gc.Width - LB.Width) - (20) * TextBoxWidthFactor, (gc.Height / 2) - LB.Height / 2 + (5) * RatioFactor)


            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            ' Chosen values come from the saved Value through PopulateListBox, otherwise from
            ' DefaultValue, where a dynamic default adds every returned value rather than only the
            ' first. PreviousVariableItem is not consulted here, and with Value and DefaultValue
            ' both empty the list starts empty.
            If Parameter.Value <> "" Then
                PopulateListBox(LB, Parameter, Parameter.Value)
            Else
                'checking if the parameter is a dynamic default value
                If Parameter.DefaultValue <> "" Then
                    If Parameter.DynamicDefaultValue Then
                        Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                        If GetDefault.Count > 0 Then
                            Dim SplashScreen As IOverlaySplashScreenHandle = Nothing
                            Try
                                If Me.Visible Then
                                    SplashScreen = ShowProgressPanel()
                                End If

                                For d As Integer = 0 To GetDefault.Count - 1
                                    LB.Items.Add(GetDefault(d))
                                Next
                            Catch ex As Exception
                                ' An exception while adding items is caught and not rethrown, so
                                ' the list keeps the items added before it and the method goes on
                                ' building the page.
                                CloseProgressPanel(SplashScreen)
                            Finally
                                CloseProgressPanel(SplashScreen)
                            End Try
                        End If
                    Else
                        PopulateListBox(LB, Parameter, Parameter.DefaultValue)
                    End If
                End If
            End If

            LB.Name = "LB_"
            ' MultiExtended lets several chosen values be selected with Shift and Ctrl, matching
            ' the grid's multi-row selection.
            LB.SelectionMode = SelectionMode.MultiExtended
            AddHandler LB.MouseDoubleClick, AddressOf ListBox_DoubleClick

            Dim Cmd_AddValues As New SimpleButton
            Cmd_AddValues.ImageOptions.SvgImage = SVGParametersImageCollection(0)
            gc.Controls.Add(Cmd_AddValues)
            Cmd_AddValues.Width = (24) * TextBoxWidthFactor
            Cmd_AddValues.Height = (24) * RatioFactor
            ' Middle-column buttons are placed from the grid: add at GV.Y + 25 and remove at GV.Y
            ' + 55, both times RatioFactor. With the grid at Y 52 this gives 77 and 107.
            Cmd_AddValues.Location = New Point(gc.Width / 2 - Cmd_AddValues.Width / 2, GV.Location.Y + (25) * RatioFactor)

            ' Dynamic lists send add and remove clicks to LoadValues and DeleteValue, static lists
            ' to AddValues and RemoveValue; the move buttons use the same handlers in both cases.
            If Parameter.Dynamic Then
                AddHandler Cmd_AddValues.Click, AddressOf LoadValues
            Else
                AddHandler Cmd_AddValues.Click, AddressOf AddValues
            End If

            Dim Cmd_RemoveValue As New SimpleButton
            Cmd_RemoveValue.ImageOptions.SvgImage = SVGParametersImageCollection(1)
            gc.Controls.Add(Cmd_RemoveValue)
            Cmd_RemoveValue.Width = (24) * TextBoxWidthFactor
            Cmd_RemoveValue.Height = (24) * RatioFactor
            Cmd_RemoveValue.Location = New Point(gc.Width / 2 - Cmd_RemoveValue.Width / 2, GV.Location.Y + (55) * RatioFactor)

            If Parameter.Dynamic Then
                AddHandler Cmd_RemoveValue.Click, AddressOf DeleteValue
            Else
                AddHandler Cmd_RemoveValue.Click, AddressOf RemoveValue
            End If

            Dim Cmd_UpValue As New SimpleButton
            Cmd_UpValue.ImageOptions.SvgImage = SVGParametersImageCollection(2)
            gc.Controls.Add(Cmd_UpValue)
            Cmd_UpValue.Width = (24) * TextBoxWidthFactor
            Cmd_UpValue.Height = (24) * RatioFactor
            ' The lower pair is measured up from the grid's bottom: the down button at GV.Y +
            ' GV.Height - 80 sits above the up button at GV.Y + GV.Height - 50. With the grid at Y
            ' 52 and 230 high these are 202 and 232.
            Cmd_UpValue.Location = New Point(gc.Width / 2 - Cmd_UpValue.Width / 2, GV.Location.Y + GV.Height - (50) * RatioFactor)
            AddHandler Cmd_UpValue.Click, AddressOf MoveUpValue

            Dim Cmd_DownValue As New SimpleButton
            Cmd_DownValue.ImageOptions.SvgImage = SVGParametersImageCollection(3)
            gc.Controls.Add(Cmd_DownValue)
            Cmd_DownValue.Width = (24) * TextBoxWidthFactor
            Cmd_DownValue.Height = (24) * RatioFactor
            Cmd_DownValue.Location = New Point(gc.Width / 2 - Cmd_DownValue.Width / 2, GV.Location.Y + GV.Height - (80) * RatioFactor)
            AddHandler Cmd_DownValue.Click, AddressOf MoveDownValue

            ' The group's bottom edge becomes ControlsAdded, so a following parameter starts below
            ' the whole picker.
            pageinfo.ControlsAdded = gc.Location.Y + gc.Height


        ElseIf Parameter.Type = "ZENTERIXFileParameter" Then
            ' File branch: builds the same grid, text box, list box and buttons as the list
            ' branch, with the same handlers and the same loading rules for static and dynamic
            ' values.
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)
            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)

            Dim gc As New GroupControl()

            gc.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            gc.Height = WizardControl1.Height / 2
            gc.ShowCaption = True
            gc.Name = Parameter.Name.Replace("(Required)", "")
            With gc
                If Parameter.Description = "" Then
                    If Parameter.Required Then
                        .Text = "* " & Parameter.Name.Replace("(Required)", "")
                    Else
                        .Text = Parameter.Name.Replace("(Required)", "")
                    End If
                Else
                    If Parameter.Required Then
                        .Text = "* " & Parameter.Description
                    Else
                        .Text = Parameter.Description
                    End If
                End If
            End With
            controlholder.Controls.Add(gc)

            If pageinfo.ControlsAdded > 0 Then
                ' Only the 5 is scaled in this offset: with RatioFactor 2 and ControlsAdded 300
                ' the group goes to 1 + 300 + 10 = 311, where the list branch gives 2 + 300 + 10 =
                ' 312. With RatioFactor 1 both agree.
                gc.Location = New Point(WizardControl1.Width / 2 - gc.Width / 2, (1 + pageinfo.ControlsAdded) + (5) * RatioFactor)
            Else
                gc.Location = New Point(WizardControl1.Width / 2 - gc.Width / 2, (1) * RatioFactor)
                objparameterpagelist.Add(gc)
            End If


            Dim GV As New GridControl
            Dim VGV As New DevExpress.XtraGrid.Views.Grid.GridView(GV)

            GV.MainView = VGV
            VGV.OptionsView.ShowHorizontalLines = DefaultBoolean.False
            VGV.OptionsView.ShowVerticalLines = DefaultBoolean.False
            VGV.OptionsView.ShowPreviewRowLines = DefaultBoolean.False
            VGV.OptionsView.ShowGroupedColumns = False
            VGV.OptionsView.ShowGroupPanel = False
            VGV.OptionsView.ShowIndicator = False
            VGV.OptionsCustomization.AllowColumnMoving = False
            VGV.OptionsCustomization.AllowGroup = False

            VGV.OptionsBehavior.AllowAddRows = DefaultBoolean.True
            VGV.OptionsSelection.MultiSelect = True
            VGV.OptionsBehavior.AllowDeleteRows = DefaultBoolean.False
            VGV.OptionsBehavior.Editable = False

            gc.Controls.Add(GV)

            GV.Width = WizardControl1.Width / (3.25)
            ' The 25 is not scaled here, so with RatioFactor 2 this grid is 25 pixels taller than
            ' the list branch's grid in the same wizard.
            GV.Height = (WizardControl1.Height / 2.35) - 25
            GV.Name = "gv_"

            'load list
            Select Case Parameter.Dynamic
                Case False
                    Dim VDT As New DataTable

                    VDT.Columns.Add("Item")
                    VDT.Columns.Add("Description")

                    For valueitem As Integer = 0 To Parameter.ValueList.Count - 1

                        Dim dr1 As DataRow
                        dr1 = VDT.NewRow()
                        dr1(0) = Parameter.ValueList(valueitem).Value
                        dr1(1) = Parameter.ValueList(valueitem).Description
                        VDT.Rows.Add(dr1)

                    Next

                    GV.DataSource = VDT


                Case True
                    Dim CS As ConnectionSchema

                    Dim SplashScreenHandler As IOverlaySplashScreenHandle = Nothing

                    Try

                        If Me.Visible Then
                            SplashScreenHandler = ShowProgressPanel()
                        End If

                        ' Unlike the list branch, no found flag stops the loop over jobs, so the
                        ' last matching job's connection is the one selected.
                        If VDMForm.IsVoV Then
                            For i As Integer = 0 To VDMForm.VoV.VoVJobs.Count - 1
                                For j As Integer = 0 To VDMForm.VoV.VoVJobs(i).Parameters.Count - 1
                                    If VDMForm.VoV.VoVJobs(i).Parameters(j).Name = Parameter.Name Then
                                        For k As Integer = 0 To VDMForm.VoV.ViewConnectionList.Count - 1
                                            Dim ConnDetails() As String = Split(VDMForm.VoV.ViewConnectionList(k), "||")
                                            If ConnDetails(0) = Path.GetFileName(VDMForm.VoV.VoVJobs(i).ViewName) Then
                                                If _ConnectionList.Exists(ConnDetails(1)) Then
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                Else
                                                    _ConnectionList.AddConnection(ConnDetails(1))
                                                    _ConnectionList.OpenConnection(ConnDetails(1))
                                                    _ConnectionList.SetConnection(ConnDetails(1))
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                            Next

                        End If

                        CS = _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection)

                        Dim DynamicQuery As String = Parameter.DynamicQuery

                        'split the DynamicQuery by reserved word
                        Dim ReserveWords As New ReservedParameterList

                        For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                            Do While Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim temp As Match = Regex.Match(DynamicQuery, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                                If temp.Success = True Then
                                    DynamicQuery = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, DynamicQuery, True)
                                End If
                            Loop
                        Next

                        DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery)
                        Dim DynamicQueryText As String = "Extra Codes: " & vbCrLf & DynamicQuery
                        If CurrentReport.RedactQuery Then DynamicQueryText = "Extra Codes: " & vbCrLf & "Redacted*****"

                        LogMessage(LogFile, CurrentReport.ViewName, DynamicQueryText, False, "", "VDMFrame", 27275, CS)

                        Dim value As New DataTable
                        If DatabaseSettings.QueryDelay > 0 AndAlso FirstLoad Then
                            Thread.Sleep(DatabaseSettings.QueryDelay * 1000)

                            'Check if the connection is closed
                            If _ConnectionList.Closed(CS.ConnectionName) Then
                                _ConnectionList.ReOpenConnection(CS.ConnectionName)
                                _ConnectionList.ConnectionsInSearch.Add(CS)
                            End If

                            Try
                                CS.FillDetail(value, DynamicQuery)
                            Finally
                                CS.DConnection.Connection.State()
                                _ConnectionList.ConnectionsInSearch.Remove(CS)
                                LogMessage(LogFile, CurrentReport.ViewName, "Running: " & CS.ConnectionName, False, "", "VDMFrame", 27896, CS)
                            End Try
                            'end delayed load

                        Else
                            CS.FillDetail(value, DynamicQuery)
                        End If

                        'check if Columns also has value

                        If value.Columns.Count = 0 Then value = CS.Result.Copy
                        FirstLoad = True
                        ' As in the list branch, the first column is renamed "Item" and sorted
                        ' only when the query has no ORDER BY of its own.
                        If Parameter.DynamicQuery.ToUpper.Contains("ORDER BY") Then
                        Else
                            value.Columns(0).ColumnName = "Item"
                            'now sort the DV
                            value.DefaultView.Sort = "Item"
                        End If
                        'convert dv to table
                        value = value.DefaultView.ToTable

                        GV.DataSource = value

                    Catch ex As Exception
                        LogMessage(LogFile, CurrentReport.ViewName, "EVx Error: " & ex.Message, False, "", "VDMFrame", 28895, _ConnectionList.ReturnConnection(_ConnectionList.SelectedConnection))
                    Finally
                        CloseProgressPanel(SplashScreenHandler)
                    End Try


            End Select

            AddHandler GV.MouseDoubleClick, AddressOf DoubleClick_Click


            Dim TE As New TextEdit
            gc.Controls.Add(TE)
            TE.Location = New Point((20) * TextBoxWidthFactor, (gc.Height / 2) - (WizardControl1.Height / 2.35) / 2 + (5) * RatioFactor)
            TE.Width = GV.Width
            TE.Name = "TE_"
            AddHandler TE.KeyPress, AddressOf NumericOnly_KeyPress
            AddHandler TE.KeyDown, AddressOf GV_KeyDown

            'Adding an image icon to textbox from DX
            Dim Cmd_Add As New SimpleButton
            Cmd_Add.ImageOptions.SvgImage = SVGParametersImageCollection(4)
            Cmd_Add.ImageOptions.SvgImageSize = New Drawing.Size(18, 18)

            gc.Controls.Add(Cmd_Add)
            Cmd_Add.Width = (24) * TextBoxWidthFactor
            Cmd_Add.Height = (20) * RatioFactor
            Cmd_Add.Location = New Point(gc.Width / 2 - Cmd_Add.Width / 2, TE.Location.Y)
            AddHandler Cmd_Add.Click, AddressOf AddCommand


            GV.Location = New Point((20) * TextBoxWidthFactor, TE.Location.Y + TE.Height + (5) * RatioFactor)
            'now add the listbox
            Dim LB As New ListBoxControl()
            gc.Controls.Add(LB)

            LB.Width = WizardControl1.Width / (3.25)
            LB.Height = WizardControl1.Height / 2.35

            LB.Location = New Point((gc.Width - LB.Width) - (20) * TextBoxWidthFactor, (gc.Height / 2) - LB.Height / 2 + (5) * RatioFactor)


            ' Initial chosen values follow the list branch: the saved Value, else the dynamic
            ' default items, else PopulateListBox with DefaultValue.
            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            If Parameter.Value <> "" Then
                PopulateListBox(LB, Parameter, Parameter.Value)
            Else
                'checking if the parameter is a dynamic default value
                If Parameter.DefaultValue <> "" Then
                    If Parameter.DynamicDefaultValue Then
                        Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                        If GetDefault.Count > 0 Then
                            Dim SplashScreen As IOverlaySplashScreenHandle = Nothing
                            Try
                                If Me.Visible Then
                                    SplashScreen = ShowProgressPanel()
                                End If

                                For d As Integer = 0 To GetDefault.Count - 1
                                    LB.Items.Add(GetDefault(d))
                                Next
                            Catch ex As Exception
                                CloseProgressPanel(SplashScreen)
                            Finally
                                CloseProgressPanel(SplashScreen)
                            End Try
                        End If
                    Else

                        PopulateListBox(LB, Parameter, Parameter.DefaultValue)

                    End If
                End If
            End If

            LB.Name = "LB_"
            LB.SelectionMode = SelectionMode.MultiExtended
            AddHandler LB.MouseDoubleClick, AddressOf ListBox_DoubleClick


            Dim Cmd_AddValues As New SimpleButton
            Cmd_AddValues.ImageOptions.SvgImage = SVGParametersImageCollection(0)
            gc.Controls.Add(Cmd_AddValues)
            Cmd_AddValues.Width = (24) * TextBoxWidthFactor
            Cmd_AddValues.Height = (24) * RatioFactor
            Cmd_AddValues.Location = New Point(gc.Width / 2 - Cmd_AddValues.Width / 2, GV.Location.Y + (25) * RatioFactor)

            ' Handler choice for the add and remove buttons depends on Dynamic exactly as in the
            ' list branch.
            If Parameter.Dynamic Then
                AddHandler Cmd_AddValues.Click, AddressOf LoadValues
            Else
                AddHandler Cmd_AddValues.Click, AddressOf AddValues
            End If


            Dim Cmd_RemoveValue As New SimpleButton
            Cmd_RemoveValue.ImageOptions.SvgImage = SVGParametersImageCollection(1)
            gc.Controls.Add(Cmd_RemoveValue)
            Cmd_RemoveValue.Width = (24) * TextBoxWidthFactor
            Cmd_RemoveValue.Height = (24) * RatioFactor
            Cmd_RemoveValue.Location = New Point(gc.Width / 2 - Cmd_RemoveValue.Width / 2, GV.Location.Y + (55) * RatioFactor)

            If Parameter.Dynamic Then
                AddHandler Cmd_RemoveValue.Click, AddressOf DeleteValue
            Else
                AddHandler Cmd_RemoveValue.Click, AddressOf RemoveValue
            End If

            Dim Cmd_UpValue As New SimpleButton
            Cmd_UpValue.ImageOptions.SvgImage = SVGParametersImageCollection(2)
            gc.Controls.Add(Cmd_UpValue)
            Cmd_UpValue.Width = (24) * TextBoxWidthFactor
            Cmd_UpValue.Height = (24) * RatioFactor
            Cmd_UpValue.Location = New Point(gc.Width / 2 - Cmd_UpValue.Width / 2, GV.Location.Y + GV.Height - (50) * RatioFactor)
            AddHandler Cmd_UpValue.Click, AddressOf MoveUpValue

            Dim Cmd_DownValue As New SimpleButton
            Cmd_DownValue.ImageOptions.SvgImage = SVGParametersImageCollection(3)
            gc.Controls.Add(Cmd_DownValue)
            Cmd_DownValue.Width = (24) * TextBoxWidthFactor
            Cmd_DownValue.Height = (24) * RatioFactor
            Cmd_DownValue.Location = New Point(gc.Width / 2 - Cmd_DownValue.Width / 2, GV.Location.Y + GV.Height - (80) * RatioFactor)
            AddHandler Cmd_DownValue.Click, AddressOf MoveDownValue

            ' The group's bottom edge becomes the page's ControlsAdded.
            pageinfo.ControlsAdded = gc.Location.Y + gc.Height

        ElseIf Parameter.Type = "ZENTERIXDateParameter" Then
            ' Date branch: a DateEdit whose mask and time editing depend on DateTimePickerType,
            ' with defaults that can come from reserved words in DefaultValue.
            Dim dte As New DevExpress.XtraEditors.DateEdit
            Dim lbe As New LabelControl
            Dim pageinfo As WizardPageInfo = GetWizardPageInfo(NewPage)
            Dim controlholder As DevExpress.XtraEditors.XtraScrollableControl = GetXTRAScrollableControl(NewPage)

            ' Display uses the DateTime format type and, to start with, not the mask; each case
            ' below that sets UseMaskAsDisplayFormat switches display to the mask. A
            ' DateTimePickerType other than these three sets no mask expression.
            dte.Properties.DisplayFormat.FormatType = FormatType.DateTime
            dte.Properties.UseMaskAsDisplayFormat = False
            Select Case Parameter.DateTimePickerType
                Case "OnlyDate"
                    ' OnlyDate masks with DateFormat, unless DatabaseSettings.NLSDates replaces it
                    ' with the pattern yyyy-MM-dd, which is then also used for display.
                    dte.Properties.MaskSettings.MaskExpression = Parameter.DateFormat
                    If DatabaseSettings.NLSDates = True Then
                        dte.Properties.MaskSettings.MaskExpression = "yyyy-MM-dd"
                        dte.Properties.UseMaskAsDisplayFormat = True
                    End If
                Case "Date and Time"
                    ' DateFormat "dd/MM/yyyy" and TimeFormat "HH:mm" give the mask "dd/MM/yyyy
                    ' HH:mm"; VistaEditTime adds time editing to the dropdown.
                    dte.Properties.MaskSettings.MaskExpression = Parameter.DateFormat & " " & Parameter.TimeFormat
                    dte.Properties.VistaEditTime = DefaultBoolean.True

                    dte.Properties.UseMaskAsDisplayFormat = True

                Case "OnlyTime"
                    dte.Properties.MaskSettings.MaskExpression = Parameter.TimeFormat
                    dte.Properties.VistaEditTime = DefaultBoolean.True
                    ' OnlyTime masks with TimeFormat alone, enables the time editor and turns
                    ' CalendarDateEditing off.
                    dte.Properties.CalendarDateEditing = False

                    dte.Properties.UseMaskAsDisplayFormat = True

            End Select
            controlholder.Controls.Add(dte)
            controlholder.Controls.Add(lbe)

            dte.Name = Parameter.Name.Replace("(Required)", "")
            dte.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            lbe.Width = WizardControl1.Width - WizardControl1.Width * 0.25
            'check the controls added of the info
            If pageinfo.ControlsAdded > 0 Then
                dte.Location = New Point(WizardControl1.Width / 2 - dte.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
                lbe.Location = New Point(WizardControl1.Width / 2 - dte.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded + (5) * RatioFactor)
            Else
                dte.Location = New Point(WizardControl1.Width / 2 - dte.Width / 2, (20) * RatioFactor + pageinfo.ControlsAdded)
                lbe.Location = New Point(WizardControl1.Width / 2 - dte.Width / 2, (5) * RatioFactor + pageinfo.ControlsAdded)
                objparameterpagelist.Add(dte)
            End If
            If Parameter.Value = Parameter.DefaultQueryValue Then Parameter.Value = ""
            ' In the date branch, a default is used when one exists and there is no saved Value
            ' or VariableFilter is set. The order tried is PreviousVariableItem under
            ' VariableFilter, then a dynamic default, then reserved-word expansion, then the raw
            ' DefaultValue.
            If Parameter.DefaultValue <> "" AndAlso (Parameter.Value = "" OrElse Parameter.VariableFilter) Then

                'check if Parameter.DefaultValue = preivousvariableitem
                If Parameter.VariableFilter AndAlso Parameter.PreviousVariableItem <> "" Then
                    dte.EditValue = Parameter.PreviousVariableItem
                Else
                    'checking if the parameter is a dynamic default value
                    If Parameter.DynamicDefaultValue Then
                        Dim GetDefault As System.Collections.Generic.List(Of String) = GetAdvParameterDefaultValue(Parameter)
                        If GetDefault.Count > 0 Then
                            dte.EditValue = GetDefault(0)
                        End If
                    Else


                        'split the default by reserved words
                        Dim ReserveWords As New ReservedParameterList
                        Dim CheckForDefault As Boolean

                        ' Reserved-word expansion here calls CheckObjectIdentifier only, without
                        ' the CheckButtonRunForDefault step used by the combo and text branches;
                        ' the first matching word still ends the search.
                        For i As Integer = 0 To ReserveWords.ReservedWords.Count - 1

                            Do While Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                Dim temp As Match = Regex.Match(Parameter.DefaultValue, ReserveWords.ReservedWords(i), RegexOptions.IgnoreCase)

                                If temp.Success = True Then

                                    Dim Res As String = CheckObjectIdentifier(ReserveWords.ReservedWords(i), temp.Value, Parameter, Parameter.DefaultValue, True).Replace("(Required)", "")

                                    'change Far East date
                                    Res = Res.Replace(" 00:00:00", "")

                                    ' The " 00:00:00" suffix was removed just above, so an
                                    ' expanded value ending in midnight loses those nine
                                    ' characters and is handed to the editor as a date alone.
                                    dte.EditValue = Res

                                    CheckForDefault = True
                                    Exit For
                                End If
                            Loop
                        Next

                        'if still no value,
                        If CheckForDefault = False Then
                            ' No reserved word matched, so the DefaultValue text goes to the
                            ' editor as written.
                            dte.EditValue = Parameter.DefaultValue
                        End If

                    End If
                End If
            Else


                ' With no Value this is only reached when DefaultValue is empty, so the editor is
                ' given an empty string.
                If Parameter.Value = "" Then
                    dte.EditValue = Parameter.DefaultValue
                Else
                    ' Saved values are mapped by DataType as in the other editors, removing
                    ' ObjectIdentifier only for "SQL Query" and "Date".
                    Select Case Parameter.DataType
                        Case "String"
                            dte.EditValue = Parameter.Value
                        Case "SQL Query"
                            If Parameter.ObjectIdentifier <> "" Then
                                dte.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                dte.EditValue = Parameter.Value
                            End If
                        Case "Date"
                            If Parameter.ObjectIdentifier <> "" Then
                                dte.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                dte.EditValue = Parameter.Value
                            End If
                        Case Else
                            dte.EditValue = Parameter.Value
                    End Select
                End If
            End If

            ' Caption rule matches the other single-value editors: Description or the cleaned
            ' name, with "* " for required parameters.
            If Parameter.Description = "" Then
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Name.Replace("(Required)", "")
                Else
                    lbe.Text = Parameter.Name.Replace("(Required)", "")
                End If
            Else
                If Parameter.Required Then
                    lbe.Text = "* " & Parameter.Description
                Else
                    lbe.Text = Parameter.Description
                End If
            End If
            ' The date editor's bottom edge becomes ControlsAdded, so the next parameter on this
            ' page is stacked below it.
            pageinfo.ControlsAdded = dte.Location.Y + dte.Height
        End If
    End Sub

#End Region

End Class
End Namespace
