' Builds the on-screen editor for one report parameter on a wizard page, choosing a combo box,
' text box, file-path memo with browse button, two-list IN picker or date editor from the
' parameter's Type. Each branch puts its controls into the page's scrollable panel and stacks them
' below earlier ones by reading and then updating the page's WizardPageInfo.ControlsAdded; the
' first control placed on a page is recorded in FirstControl. The starting value comes from the
' saved Value, a previous variable item, a default-value query, a reserved-word expansion or the
' literal default, in an order each branch fixes. Dynamic parameters query the selected
' connection, which for VoV runs is switched to a view's own connection, and the shared
' FirstDynamic flag makes later queries wait QueryDelay seconds when that setting is positive.
' Option Compare Text makes every = and <> string test in the file case-insensitive, so a Type of
' "combobox" or a DataType of "string" matches too.
Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.Accessibility
Imports DevExpress.XtraCharts
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraWizard
Imports VDM.BusinessLayer
Imports VDM.DataLayer.Connection
Imports DevExpress.Utils.Svg

Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' One branch runs per call, chosen by Parameter.Type. A Type that names none of the five cases
    ''' adds no controls and leaves the page's ControlsAdded as it was. UseDefaultValue serves the
    ''' reserved-word loops of the Combobox, Value and Date Time Picker branches. It starts False
    ''' and each loop rewrites it on every pass, so when the reserved-word list is empty the loop
    ''' never runs and the literal DefaultValue is not written to the editor.
    ''' </summary>
    Private Sub CreateParameter(Parameter As ViewParameter, ParameterPage As WizardPage)
        Dim UseDefaultValue As Boolean
        ' Combobox: a ComboBoxEdit with a label above it. The items come from the dynamic query's
        ' first column or from ValueList, while EditValue is set on its own path below, so the
        ' value shown at start need not be one of the items.
        If Parameter.Type = "Combobox" Then
            Dim ComboBox As New ComboBoxEdit
            Dim ComboLabel As New LabelControl
            ComboLabel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
            ' The label font follows heightscale through GetFontSizeDelta. With AutoSizeMode
            ' Vertical the label keeps the width set below and grows in height when a long caption
            ' wraps.
            ComboLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            ComboLabel.Appearance.Options.UseFont = True
            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            ' Controls go into the page's scrollable panel, so a page holding many parameters can
            ' scroll. The page's WizardPageInfo carries the running layout position from one call
            ' to the next for the same page.
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)
            WizardPagePanel.Controls.Add(ComboBox)
            WizardPagePanel.Controls.Add(ComboLabel)
            ' Every "?" is removed from the control name, so a parameter named "?Region?" gives a
            ' control named "Region". Two parameters that differ only in "?" characters therefore
            ' produce controls with the same name on one page.
            ComboBox.Name = Parameter.Name.Replace("?", "")
            ' The editor and the label are three quarters of the wizard's width and are centred on
            ' it below. With a width of 800 they are 600 wide and start at 400 - 300 = 100. The
            ' Double results are narrowed to whole pixels when they are assigned.
            ComboBox.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            ComboLabel.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            ' ControlsAdded holds the bottom edge of the previous control on this page, or 0 for
            ' the first. The label sits 15 * heightscale above its editor. With heightscale 1 the
            ' first label goes at y 5 and its editor at y 20. If that editor is 20 high,
            ' ControlsAdded becomes 40, so the next label goes at 5 + 40 + 5 = 50 and its editor
            ' at 20 + 40 + 5 = 65. That leaves 10 pixels below the previous editor.
            If WizardPageInfo.ControlsAdded > 0 Then
                ComboBox.Location = New Point((WizardControl1.Width / 2) - (ComboBox.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
                ComboLabel.Location = New Point((WizardControl1.Width / 2) - (ComboBox.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                ComboBox.Location = New Point((WizardControl1.Width / 2) - (ComboBox.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded)
                ComboLabel.Location = New Point((WizardControl1.Width / 2) - (ComboBox.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded)
                ' Only the first control placed on a page is appended to FirstControl. Later
                ' controls on the same page are not added.
                FirstControl.Add(ComboBox)
            End If
            ' A Value equal to DefaultQueryValue counts as no value. It is cleared so the default
            ' rules below run again instead of showing the stored query value. This changes
            ' Parameter.Value itself, not only the editor.
            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If
            ' The order is as follows. With no Value and no VariableFilter, the default is shown:
            ' the default-value query's first row, else a reserved-word expansion, else
            ' DefaultValue as written. With VariableFilter, a non-empty PreviousVariableItem wins,
            ' then the same default sources but without reserved-word expansion. In every other
            ' case the saved Value is shown.
            If Parameter.Value = "" And Not Parameter.VariableFilter Then
                If Parameter.DynamicDefaultValue Then
                    ' When the default-value query returns no rows the editor stays empty.
                    ' DefaultValue is not used as a fallback in that case.
                    Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                    If DynamicResults.Count > 0 Then
                        ComboBox.EditValue = DynamicResults.Item(0)
                    End If
                Else
                    ' Each reserved-word pattern is tried against DefaultValue in list order, and
                    ' the first one that matches ends the loop. The expanded text loses every
                    ' single quote and every space before CheckForWRWord sees it, so an expansion
                    ' of 'A B' arrives as AB. Nothing is passed where the dynamic-query code below
                    ' passes the connection.
                    Dim RWords As New NonRangedReservedWords
                    For iRWord = 0 To RWords.ReservedWords.Count - 1
                        Dim RWordsMatch As Match = Regex.Match(Parameter.DefaultValue, RWords.ReservedWords(iRWord), RegexOptions.IgnoreCase)
                        If RWordsMatch.Success Then
                            Dim ReservedWordValue As String = ReservedWords.NonRangeReservedWords(RWords.ReservedWords(iRWord), RWordsMatch.Value, Parameter, Parameter.DefaultValue, True, Nothing)
                            ReservedWordValue = ReservedWordValue.Replace("'", "")
                            ReservedWordValue = CheckForWRWord(ReservedWordValue.Replace(" ", ""), RWords.ReservedWords(iRWord), Parameter)
                            ComboBox.EditValue = ReservedWordValue
                            UseDefaultValue = False
                            Exit For
                        Else
                            UseDefaultValue = True
                        End If
                    Next

                    ' This is True only when every pattern failed to match, so DefaultValue is
                    ' shown exactly as written.
                    If UseDefaultValue Then
                        ComboBox.EditValue = Parameter.DefaultValue
                    End If
                End If
            Else
                ' VariableFilter takes this path even when Value is set, and the saved Value is
                ' ignored. PreviousVariableItem is tried first, then the default query's first
                ' row, then DefaultValue.
                If Parameter.VariableFilter Then
                    If Parameter.PreviousVariableItem <> "" Then
                        ComboBox.EditValue = Parameter.PreviousVariableItem
                    Else
                        If Parameter.DynamicDefaultValue Then
                            Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                            If DynamicResults.Count > 0 Then
                                ComboBox.EditValue = DynamicResults.Item(0)
                            End If
                        Else
                            ComboBox.EditValue = Parameter.DefaultValue
                        End If
                    End If
                Else
                    ' For the String and DateTime data types, every occurrence of ObjectIdentifier
                    ' is removed from the saved Value before it is shown. With identifier ' and
                    ' Value 'North', the editor shows North. "None" and any other type show Value
                    ' unchanged, and so do String and DateTime when no identifier is set.
                    Select Case Parameter.DataType
                        Case "None"
                            ComboBox.EditValue = Parameter.Value
                        Case "String"
                            If Parameter.ObjectIdentifier <> "" Then
                                ComboBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ComboBox.EditValue = Parameter.Value
                            End If
                        Case "DateTime"
                            If Parameter.ObjectIdentifier <> "" Then
                                ComboBox.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                ComboBox.EditValue = Parameter.Value
                            End If
                        Case Else
                            ComboBox.EditValue = Parameter.Value
                    End Select
                End If
            End If
            ' The label text is Description when one is present, otherwise Name with every "?"
            ' removed. Required adds a leading "*", so a required "?Region" with no description
            ' reads *Region.
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    ComboLabel.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    ComboLabel.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    ComboLabel.Text = "*" & Parameter.Description
                Else
                    ComboLabel.Text = Parameter.Description
                End If
            End If
            ' Dynamic parameters load their items from a query, and all others take them from
            ' ValueList. Both paths only add items and do not change the EditValue chosen above.
            Select Case Parameter.Dynamic
                Case True
                    Dim DynamicSplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        ' The overlay appears only when the form is visible. While pages are built
                        ' before the form is shown, DynamicSplash stays Nothing and is handed to
                        ' CloseProgressPanel as such.
                        If (Me.Visible) Then
                            DynamicSplash = ShowProgressPanel()
                        End If
                        Try
                            Dim ConnectionToUse As ConnectionSchema
                            ' For VoV runs, the view whose job declares a parameter of this name
                            ' decides the connection. That view's file name is looked up in
                            ' ViewConnectionList, and the connection of the matching entry becomes
                            ' current; it is first added and opened if the application does not
                            ' hold it yet. The job loop is not left after a match, so when several
                            ' jobs declare the parameter, the last job with a matching entry
                            ' decides the selection.
                            If RunInfo.IsVoV Then
                                For iVoVJobs = 0 To RunInfo.VoV.VoVJobs.Count - 1
                                    For iParams = 0 To RunInfo.VoV.VoVJobs(iVoVJobs).Parameters.Count - 1
                                        If RunInfo.VoV.VoVJobs(iVoVJobs).Parameters(iParams).Name = Parameter.Name Then
                                            For iVoVConnectionList = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                                ' Entries have the form "view file name||connection
                                                ' name", and only the file-name part of the job's
                                                ' ViewName is compared. An entry with no "||" whose
                                                ' first part matches has no element 1, and the
                                                ' exception this raises ends in the Catch below.
                                                Dim ConnectionSplit = Split(RunInfo.VoV.ViewConnectionList(iVoVConnectionList), "||")
                                                If ConnectionSplit(0) = Path.GetFileName(RunInfo.VoV.VoVJobs(iVoVJobs).ViewName) Then
                                                    If AppConnections.Exists(ConnectionSplit(1)) Then
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    Else
                                                        AppConnections.AddConnection(ConnectionSplit(1))
                                                        AppConnections.OpenConnection(ConnectionSplit(1))
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If
                            ' The current selection is either the VoV choice above or whatever was
                            ' already selected. It is passed through ResolveDynamicQueryConnection
                            ' with the query text, and the connection returned is the one used
                            ' from here on.
                            ConnectionToUse = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                            Dim DynamicQuery As String = Parameter.DynamicQuery
                            ConnectionToUse = ResolveDynamicQueryConnection(ConnectionToUse, DynamicQuery)
                            Dim NRRWords As New NonRangedReservedWords
                            ' Reserved words are substituted into the query one pattern at a time,
                            ' in list order. Each step works on the text the previous one
                            ' produced. Unlike the default-value loop, this loop does not stop at
                            ' the first match, so several different reserved words in one query
                            ' are all expanded, and the live connection is passed to each
                            ' expansion.
                            For iNRRWord = 0 To NRRWords.ReservedWords.Count - 1
                                Dim RWordsMatch As Match = Regex.Match(DynamicQuery, NRRWords.ReservedWords(iNRRWord), RegexOptions.IgnoreCase)
                                If RWordsMatch.Success Then
                                    DynamicQuery = ReservedWords.NonRangeReservedWords(NRRWords.ReservedWords(iNRRWord), RWordsMatch.Value, Parameter, DynamicQuery, True, ConnectionToUse)
                                End If
                            Next
                            ' UpdateParameterQuery runs after all reserved-word substitution. The
                            ' text it returns is the text that is logged and executed.
                            DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery, ConnectionToUse)
                            Dim LogDQ As String = "Dynamic Query sent: " & DynamicQuery
                            ' When the report has RedactQuery set, only a fixed notice is logged
                            ' instead of the query text.
                            If CurrentReport.RedactQuery Then
                                LogDQ = "Dynamic Query Redacted."
                            End If
                            WriteLog(ProcessID, CurrentReport.ViewName, LogDQ, False, "", "Info", 27273, ConnectionToUse, Nothing)
                            Dim ParameterValueResult As New DataTable
                            ' FirstDynamic is True once any dynamic query has completed. So when
                            ' QueryDelay is positive, the first query runs at once and each later
                            ' one first sleeps QueryDelay seconds: a setting of 3 sleeps 3000 ms.
                            ' The sleep runs on the thread building the form and holds it for that
                            ' time.
                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                ' ReOpenConnection runs only when Closed reports the named
                                ' connection as closed, and only then is the connection added to
                                ' ConnectionsInSearch. A connection that is already open is
                                ' queried as it is, yet it is still closed and removed from
                                ' ConnectionsInSearch afterwards.
                                If AppConnections.Closed(ConnectionToUse.ConnectionName) Then
                                    AppConnections.ReOpenConnection(ConnectionToUse.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(ConnectionToUse)
                                End If
                                ' The Finally closes the underlying connection and removes it from
                                ' ConnectionsInSearch even when FillDetail throws. The exception
                                ' still reaches the outer Catch afterwards. Without a delay, the
                                ' connection stays as FillDetail left it.
                                Try
                                    ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                                Finally
                                    ConnectionToUse.DConnection.Connection.Close()
                                    AppConnections.ConnectionsInSearch.Remove(ConnectionToUse)
                                    WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & ConnectionToUse.ConnectionName, False, "", "Info", 27893, ConnectionToUse, Nothing)
                                End Try
                            Else
                                ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                            End If
                            ' A table that has no columns after FillDetail is replaced by a copy
                            ' of the connection's Result. The copy gives this control its own
                            ' table rather than the object the connection holds.
                            If ParameterValueResult.Columns.Count = 0 Then
                                ParameterValueResult = ConnectionToUse.Result.Copy
                            End If
                            ' FirstDynamic is set only after the query and the fallback succeed. A
                            ' query that throws leaves FirstDynamic as it was.
                            FirstDynamic = True
                            ParameterValueResult = DynamicParameterQueryMetadata.PrepareValues(ParameterValueResult, DynamicQuery)
                            ' Only the first column of each prepared row becomes an item,
                            ' converted with ToString. A DBNull cell therefore gives an empty
                            ' item, and extra columns are ignored. An empty result leaves the list
                            ' with no items.
                            For Each Item As DataRow In ParameterValueResult.Rows
                                ComboBox.Properties.Items.Add(Item.Item(0).ToString)
                            Next
                        Catch ex As Exception
                            ' Any failure from connection selection through item filling is logged
                            ' as a warning against the currently selected connection and then
                            ' swallowed. The combo keeps whatever items were added before the
                            ' failure.
                            WriteLog(ProcessID, CurrentReport.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28893, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                        End Try
                    Finally
                        ' Runs after both success and failure, so an overlay shown above is closed
                        ' either way.
                        CloseProgressPanel(DynamicSplash)
                    End Try
                Case Else
                    ' Static items are the Value of each ValueList entry, in list order.
                    ' Descriptions are not shown in this branch.
                    For i = 0 To Parameter.ValueList.Count - 1
                        ComboBox.Properties.Items.Add(Parameter.ValueList.Item(i).Value)
                    Next
            End Select
            ' Records this editor's bottom edge as the page's new stacking position. The label
            ' sits above its editor, so the editor's bottom is the lowest point of the pair.
            WizardPageInfo.ControlsAdded = ComboBox.Location.Y + ComboBox.Height
        ElseIf Parameter.Type = "Value" Then
            ' Value: a free-text TextEdit with a label. Its layout and starting value follow the
            ' same rules as the Combobox branch.
            Dim Txt As New TextEdit
            Dim TextLabel As New LabelControl
            TextLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
            TextLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            TextLabel.Appearance.Options.UseFont = True

            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)
            WizardPagePanel.Controls.Add(Txt)
            WizardPagePanel.Controls.Add(TextLabel)

            Txt.Name = Parameter.Name.Replace("?", "")
            Txt.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            TextLabel.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

            If WizardPageInfo.ControlsAdded > 0 Then
                Txt.Location = New Point((WizardControl1.Width / 2) - (Txt.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
                TextLabel.Location = New Point((WizardControl1.Width / 2) - (Txt.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                Txt.Location = New Point((WizardControl1.Width / 2) - (Txt.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded)
                TextLabel.Location = New Point((WizardControl1.Width / 2) - (Txt.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded)
                FirstControl.Add(Txt)
            End If

            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If

            If Parameter.Value = "" And Not Parameter.VariableFilter Then
                If Parameter.DynamicDefaultValue Then
                    Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                    If DynamicResults.Count > 0 Then
                        Txt.EditValue = DynamicResults.Item(0)
                    End If
                Else
                    Dim RWords As New NonRangedReservedWords
                    For iRWord = 0 To RWords.ReservedWords.Count - 1
                        Dim RWordsMatch As Match = Regex.Match(Parameter.DefaultValue, RWords.ReservedWords(iRWord), RegexOptions.IgnoreCase)
                        If RWordsMatch.Success Then
                            Dim ReservedWordValue As String = ReservedWords.NonRangeReservedWords(RWords.ReservedWords(iRWord), RWordsMatch.Value, Parameter, Parameter.DefaultValue, True, Nothing)
                            ReservedWordValue = ReservedWordValue.Replace("'", "")
                            ReservedWordValue = CheckForWRWord(ReservedWordValue.Replace(" ", ""), RWords.ReservedWords(iRWord), Parameter)
                            Txt.EditValue = ReservedWordValue
                            UseDefaultValue = False
                            Exit For
                        Else
                            UseDefaultValue = True
                        End If
                    Next

                    If UseDefaultValue Then
                        Txt.EditValue = Parameter.DefaultValue
                    End If
                End If
            Else
                If Parameter.VariableFilter Then
                    If Parameter.PreviousVariableItem <> "" Then
                        Txt.EditValue = Parameter.PreviousVariableItem
                    Else
                        If Parameter.DynamicDefaultValue Then
                            Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                            If DynamicResults.Count > 0 Then
                                Txt.EditValue = DynamicResults.Item(0)
                            End If
                        Else
                            Txt.EditValue = Parameter.DefaultValue
                        End If
                    End If
                Else
                    Select Case Parameter.DataType
                        Case "None"
                            Txt.EditValue = Parameter.Value
                        Case "String"
                            If Parameter.ObjectIdentifier <> "" Then
                                Txt.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                Txt.EditValue = Parameter.Value
                            End If
                        Case "DateTime"
                            If Parameter.ObjectIdentifier <> "" Then
                                Txt.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else

                                Txt.EditValue = Parameter.Value
                            End If
                        Case Else
                            Txt.EditValue = Parameter.Value
                    End Select
                End If
            End If

            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    TextLabel.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    TextLabel.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    TextLabel.Text = "*" & Parameter.Description
                Else
                    TextLabel.Text = Parameter.Description
                End If
            End If

            ' A dynamic Value parameter runs the same query as the Combobox branch but has no item
            ' list. The result can only supply the starting text.
            If Parameter.Dynamic = True Then
                Dim DynamicSplash As IOverlaySplashScreenHandle = Nothing
                Try
                    If (Me.Visible) Then
                        DynamicSplash = ShowProgressPanel()
                    End If
                    Try
                        Dim ConnectionToUse As ConnectionSchema
                        If RunInfo.IsVoV Then
                            For iVoVJobs = 0 To RunInfo.VoV.VoVJobs.Count - 1
                                For iParams = 0 To RunInfo.VoV.VoVJobs(iVoVJobs).Parameters.Count - 1
                                    If RunInfo.VoV.VoVJobs(iVoVJobs).Parameters(iParams).Name = Parameter.Name Then
                                        For iVoVConnectionList = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                            Dim ConnectionSplit = Split(RunInfo.VoV.ViewConnectionList(iVoVConnectionList), "||")
                                            If ConnectionSplit(0) = Path.GetFileName(RunInfo.VoV.VoVJobs(iVoVJobs).ViewName) Then
                                                If AppConnections.Exists(ConnectionSplit(1)) Then
                                                    AppConnections.SetConnection(ConnectionSplit(1))
                                                Else
                                                    AppConnections.AddConnection(ConnectionSplit(1))
                                                    AppConnections.OpenConnection(ConnectionSplit(1))
                                                    AppConnections.SetConnection(ConnectionSplit(1))
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        ConnectionToUse = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                        Dim DynamicQuery As String = Parameter.DynamicQuery
                        ConnectionToUse = ResolveDynamicQueryConnection(ConnectionToUse, DynamicQuery)
                        Dim NRRWords As New NonRangedReservedWords
                        For iNRRWord = 0 To NRRWords.ReservedWords.Count - 1
                            Dim RWordsMatch As Match = Regex.Match(DynamicQuery, NRRWords.ReservedWords(iNRRWord), RegexOptions.IgnoreCase)
                            If RWordsMatch.Success Then
                                DynamicQuery = ReservedWords.NonRangeReservedWords(NRRWords.ReservedWords(iNRRWord), RWordsMatch.Value, Parameter, DynamicQuery, True, ConnectionToUse)
                            End If
                        Next
                        DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery, ConnectionToUse)
                        Dim LogDQ As String = "Dynamic Query sent: " & DynamicQuery
                        If CurrentReport.RedactQuery Then
                            LogDQ = "Dynamic Query Redacted."
                        End If
                        WriteLog(ProcessID, CurrentReport.ViewName, LogDQ, False, "", "Info", 27273, ConnectionToUse, Nothing)
                        Dim ParameterValueResult As New DataTable
                        ' The delay rule is the same as in the Combobox branch. Here the close and
                        ' the ConnectionsInSearch removal follow FillDetail directly, so they run
                        ' only when the query returns without an exception.
                        If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                            Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                            If AppConnections.Closed(ConnectionToUse.ConnectionName) Then
                                AppConnections.ReOpenConnection(ConnectionToUse.ConnectionName)
                                AppConnections.ConnectionsInSearch.Add(ConnectionToUse)
                            End If
                            ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                            ConnectionToUse.DConnection.Connection.Close()
                            AppConnections.ConnectionsInSearch.Remove(ConnectionToUse)
                            WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & ConnectionToUse.ConnectionName, False, "", "Info", 27893, ConnectionToUse, Nothing)
                        Else
                            ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                        End If
                        If ParameterValueResult.Columns.Count = 0 Then
                            ParameterValueResult = ConnectionToUse.Result.Copy
                        End If
                        FirstDynamic = True
                        ParameterValueResult = DynamicParameterQueryMetadata.PrepareValues(ParameterValueResult, DynamicQuery)
                        ' The first cell of the first row fills the editor only when DefaultValue
                        ' is "" and nothing was set above from Value, the previous item or a
                        ' dynamic default. An empty result leaves the earlier value in place.
                        If ParameterValueResult.Rows.Count > 0 Then
                            If Parameter.DefaultValue = "" AndAlso Convert.ToString(Txt.EditValue) = "" Then
                                Txt.EditValue = ParameterValueResult.Rows(0)(0).ToString
                            End If
                        End If
                    Catch ex As Exception
                        WriteLog(ProcessID, CurrentReport.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28893, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                    End Try
                Finally
                    CloseProgressPanel(DynamicSplash)
                End Try
            End If
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    TextLabel.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    TextLabel.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    TextLabel.Text = "*" & Parameter.Description
                Else
                    TextLabel.Text = Parameter.Description
                End If
            End If
            ' The next parameter on this page is placed below this text box.
            WizardPageInfo.ControlsAdded = Txt.Location.Y + Txt.Height
        ElseIf Parameter.Type = "Open Dialog" Then
            ' Open Dialog: a MemoEdit holding a path, with a ".." button beside it whose Click
            ' goes to BtnClick. The button is named "Btn" followed by the memo's name, for example
            ' BtnRegion.
            Dim FileLoc As New MemoEdit
            Dim FileLabel As New LabelControl
            FileLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
            FileLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            FileLabel.Appearance.Options.UseFont = True

            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)
            ' A new TextEdit is created only to read its default height. That height is given to
            ' the memo and the button, so the multi-line editor starts at single-line height.
            ' HeightSetter is not added to any container here.
            Dim HeightSetter As New TextEdit
            FileLoc.Height = HeightSetter.Height
            WizardPagePanel.Controls.Add(FileLoc)
            WizardPagePanel.Controls.Add(FileLabel)
            Dim Btn As New SimpleButton
            Btn.Width = 30
            Btn.Height = FileLoc.Height
            Btn.Text = ".."
            WizardPagePanel.Controls.Add(Btn)

            FileLoc.Name = Parameter.Name.Replace("?", "")
            Btn.Name = "Btn" & FileLoc.Name
            FileLoc.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            FileLabel.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            If WizardPageInfo.ControlsAdded > 0 Then
                FileLoc.Location = New Point((WizardControl1.Width / 2) - (FileLoc.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
                FileLabel.Location = New Point((WizardControl1.Width / 2) - (FileLoc.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                FileLoc.Location = New Point((WizardControl1.Width / 2) - (FileLoc.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded)
                FileLabel.Location = New Point((WizardControl1.Width / 2) - (FileLoc.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded)
                FirstControl.Add(FileLoc)
            End If
            ' The memo is narrowed by 40 after centring, so its left edge stays put and its right
            ' edge moves in. With a wizard width of 800, the memo runs from 100 to 100 + 560 =
            ' 660. The 30-wide button runs from 675 to 705, level with the memo's top.
            FileLoc.Width = FileLoc.Width - 40
            Btn.Top = FileLoc.Top
            Btn.Left = WizardControl1.Width - 125
            AddHandler Btn.Click, AddressOf BtnClick
            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If
            ' The starting value follows the Combobox rules, except that DefaultValue is not run
            ' through reserved-word expansion. It is shown as written whenever the default query
            ' is not used.
            If Parameter.Value = "" And Not Parameter.VariableFilter Then
                If Parameter.DynamicDefaultValue Then
                    Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                    If DynamicResults.Count > 0 Then
                        FileLoc.EditValue = DynamicResults.Item(0)
                    End If
                Else
                    FileLoc.EditValue = Parameter.DefaultValue
                End If
            Else
                If Parameter.VariableFilter Then
                    If Parameter.PreviousVariableItem <> "" Then
                        FileLoc.EditValue = Parameter.PreviousVariableItem
                    Else
                        If Parameter.DynamicDefaultValue Then
                            Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                            If DynamicResults.Count > 0 Then
                                FileLoc.EditValue = DynamicResults.Item(0)
                            End If
                        Else
                            FileLoc.EditValue = Parameter.DefaultValue
                        End If
                    End If
                Else
                    Select Case Parameter.DataType
                        Case "None"
                            FileLoc.EditValue = Parameter.Value
                        Case "String"
                            If Parameter.ObjectIdentifier <> "" Then
                                FileLoc.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                FileLoc.EditValue = Parameter.Value
                            End If
                        Case "DateTime"
                            If Parameter.ObjectIdentifier <> "" Then
                                FileLoc.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                            Else
                                FileLoc.EditValue = Parameter.Value
                            End If
                        Case Else
                            FileLoc.EditValue = Parameter.Value
                    End Select
                End If
            End If
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    FileLabel.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    FileLabel.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    FileLabel.Text = "*" & Parameter.Description
                Else
                    FileLabel.Text = Parameter.Description
                End If
            End If
            WizardPageInfo.ControlsAdded = FileLoc.Location.Y + FileLoc.Height
        ElseIf Parameter.Type = "IN" Then
            ' IN: a captioned GroupControl holding an entry box, a grid of available values, a
            ' list of chosen values and buttons between them. The group carries the parameter's
            ' name and caption. The inner controls use fixed names (ValueList, IndividualValue,
            ' SelectedList), which are unique only within their own group.
            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)
            Dim BorderBox As New GroupControl With {.ShowCaption = True, .Name = Parameter.Name.Replace("?", "")}
            WizardPagePanel.Controls.Add(BorderBox)
            BorderBox.AppearanceCaption.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            BorderBox.AppearanceCaption.Options.UseFont = True
            ' The group is 75% of the wizard's width and 60% of its height. At 800 by 600 that is
            ' 600 by 360.
            BorderBox.Width = WizardControl1.Width * 0.75
            BorderBox.Height = WizardControl1.Height * 0.6
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    BorderBox.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    BorderBox.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    BorderBox.Text = "*" & Parameter.Description
                Else
                    BorderBox.Text = Parameter.Description
                End If
            End If
            ' The group is centred using client widths. The first group on a page sits 1 *
            ' heightscale from the top, and a later group sits 6 * heightscale below the previous
            ' control, closer than the 10 * heightscale gap used for single editors.
            If WizardPageInfo.ControlsAdded > 0 Then
                BorderBox.Location = New Point((WizardControl1.ClientSize.Width / 2) - (BorderBox.ClientSize.Width / 2), (1 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                BorderBox.Location = New Point((WizardControl1.ClientSize.Width / 2) - (BorderBox.ClientSize.Width / 2), (1 * heightscale))
                FirstControl.Add(BorderBox)
            End If
            ' The grid shows the available values read-only, with multi-row selection and no group
            ' panel, row indicator, grouping or column moving. Rows can only be picked and moved
            ' across to the chosen list.
            Dim ValueListView As New GridControl()
            Dim ValueListViewMain As New GridView(ValueListView)
            ValueListView.MainView = ValueListViewMain
            ValueListViewMain.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowGroupedColumns = False
            ValueListViewMain.OptionsView.ShowGroupPanel = False
            ValueListViewMain.OptionsView.ShowIndicator = False
            ValueListViewMain.OptionsSelection.MultiSelect = True
            ValueListViewMain.OptionsCustomization.AllowColumnMoving = False
            ValueListViewMain.OptionsCustomization.AllowGroup = False
            ValueListViewMain.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False
            ValueListViewMain.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsBehavior.Editable = False
            BorderBox.Controls.Add(ValueListView)
            ' The grid is the wizard width divided by 3.25, and the wizard height divided by 2.35
            ' less 25 * heightscale. At 800 by 600 with scale 1 that is about 246 by 230. Its
            ' position is set later, once the entry box above it has been placed.
            ValueListView.Width = WizardControl1.Width / 3.25
            ValueListView.Height = (WizardControl1.Height / 2.35) - (25 * heightscale)
            ValueListView.Name = "ValueList"
            Select Case Parameter.Dynamic
                Case True
                    Dim DynamicSplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        If (Me.Visible) Then
                            DynamicSplash = ShowProgressPanel()
                        End If
                        Try
                            Dim ConnectionToUse As ConnectionSchema
                            ' GetVoVDB ends the job loop as soon as a matching connection entry is
                            ' found. So here the first job that declares the parameter and has an
                            ' entry decides the connection, while the other branches keep scanning
                            ' later jobs.
                            Dim GetVoVDB As Boolean
                            If RunInfo.IsVoV Then
                                For iVoVJobs = 0 To RunInfo.VoV.VoVJobs.Count - 1
                                    For iParams = 0 To RunInfo.VoV.VoVJobs(iVoVJobs).Parameters.Count - 1
                                        If RunInfo.VoV.VoVJobs(iVoVJobs).Parameters(iParams).Name = Parameter.Name Then
                                            For iVoVConnectionList = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                                Dim ConnectionSplit = Split(RunInfo.VoV.ViewConnectionList(iVoVConnectionList), "||")
                                                If ConnectionSplit(0) = Path.GetFileName(RunInfo.VoV.VoVJobs(iVoVJobs).ViewName) Then
                                                    GetVoVDB = True
                                                    If AppConnections.Exists(ConnectionSplit(1)) Then
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    Else
                                                        AppConnections.AddConnection(ConnectionSplit(1))
                                                        AppConnections.OpenConnection(ConnectionSplit(1))
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Next
                                    If GetVoVDB = True Then
                                        Exit For
                                    End If
                                Next
                            End If
                            ConnectionToUse = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                            Dim DynamicQuery As String = Parameter.DynamicQuery
                            ConnectionToUse = ResolveDynamicQueryConnection(ConnectionToUse, DynamicQuery)
                            Dim NRRWords As New NonRangedReservedWords
                            For iNRRWord = 0 To NRRWords.ReservedWords.Count - 1
                                Dim RWordsMatch As Match = Regex.Match(DynamicQuery, NRRWords.ReservedWords(iNRRWord), RegexOptions.IgnoreCase)
                                If RWordsMatch.Success Then
                                    DynamicQuery = ReservedWords.NonRangeReservedWords(NRRWords.ReservedWords(iNRRWord), RWordsMatch.Value, Parameter, DynamicQuery, True, ConnectionToUse)
                                End If
                            Next
                            DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery, ConnectionToUse)
                            Dim LogDQ As String = "Dynamic Query sent: " & DynamicQuery
                            If CurrentReport.RedactQuery Then
                                LogDQ = "Dynamic Query Redacted."
                            End If
                            WriteLog(ProcessID, CurrentReport.ViewName, LogDQ, False, "", "Info", 27274, ConnectionToUse, Nothing)
                            Dim ParameterValueResult As New DataTable
                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(ConnectionToUse.ConnectionName) Then
                                    AppConnections.ReOpenConnection(ConnectionToUse.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(ConnectionToUse)
                                End If
                                ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                                ConnectionToUse.DConnection.Connection.Close()
                                AppConnections.ConnectionsInSearch.Remove(ConnectionToUse)
                                WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & ConnectionToUse.ConnectionName, False, "", "Info", 27895, ConnectionToUse, Nothing)
                            Else
                                ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                            End If
                            If ParameterValueResult.Columns.Count = 0 Then
                                ParameterValueResult = ConnectionToUse.Result.Copy
                            End If
                            FirstDynamic = True
                            ParameterValueResult = DynamicParameterQueryMetadata.PrepareValues(ParameterValueResult, DynamicQuery)
                            ' Dynamic values bind the whole prepared table to the grid, with every
                            ' column present. ApplyDynamicParameterColumnCaptions then sets the
                            ' column captions from the query and the table.
                            ValueListView.DataSource = ParameterValueResult
                            ApplyDynamicParameterColumnCaptions(ValueListViewMain, DynamicQuery, ParameterValueResult)
                        Catch ex As Exception
                            ' On failure the grid gets no data source and stays empty, while the
                            ' rest of the group is still built below.
                            WriteLog(ProcessID, CurrentReport.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28894, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                        End Try
                    Finally
                        CloseProgressPanel(DynamicSplash)
                    End Try
                Case Else
                    ' Static values are shown as a two-column Value and Description table, built
                    ' from ValueList in order.
                    Dim ParameterValueTable As New DataTable
                    ParameterValueTable.Columns.Add("Value")
                    ParameterValueTable.Columns.Add("Description")
                    For i = 0 To Parameter.ValueList.Count - 1
                        Dim NewRow As DataRow = ParameterValueTable.NewRow
                        NewRow(0) = Parameter.ValueList.Item(i).Value
                        NewRow(1) = Parameter.ValueList.Item(i).Description
                        ParameterValueTable.Rows.Add(NewRow)
                    Next
                    ValueListView.DataSource = ParameterValueTable
            End Select

            ' A double-click on a grid row goes to DynamicDoubleClickAddListBoxItem for both
            ' dynamic and static lists. The add buttons differ here, because they choose their
            ' handler by Parameter.Dynamic.
            AddHandler ValueListView.MouseDoubleClick, AddressOf DynamicDoubleClickAddListBoxItem

            Dim IndividualValue As New TextEdit
            BorderBox.Controls.Add(IndividualValue)
            ' The entry box's top is half the group height, less half of the wizard height divided
            ' by 2.35, plus 5 * heightscale. For a 360-high group, a wizard height of 600 and
            ' scale 1, that is 180 - 127.7 + 5, about 57. The grid starts 5 * heightscale below
            ' the entry box, and the button next to the box is centred in the group at the box's
            ' height.
            IndividualValue.Location = New Point((20 * widthscale), ((BorderBox.Height / 2) - (WizardControl1.Height / 2.35) / 2) + (5 * heightscale))
            IndividualValue.Width = ValueListView.Width
            IndividualValue.Name = "IndividualValue"
            AddHandler IndividualValue.KeyPress, AddressOf AddIndividualItemKeyPress
            AddHandler IndividualValue.KeyDown, AddressOf TxtItems_KeyDown
            Dim AddIndividualBtn As New SimpleButton
            ' The button images are picked by index from SVGParametersImageCollection. Index 4 is
            ' the entry-box button, 0 is add, 1 is add all, 2 is remove and 3 is remove all.
            ' Reordering that collection changes the buttons in every IN group.
            AddIndividualBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(4)
            AddIndividualBtn.ImageOptions.SvgImageSize = New Size(18, 18)
            BorderBox.Controls.Add(AddIndividualBtn)
            AddIndividualBtn.Width = 24 * widthscale
            AddIndividualBtn.Height = 20 * heightscale
            AddIndividualBtn.Location = New Point((BorderBox.Width / 2) - (AddIndividualBtn.Width / 2), IndividualValue.Location.Y)
            AddHandler AddIndividualBtn.Click, AddressOf AddIndividualItem
            ValueListView.Location = New Point((20 * widthscale), (IndividualValue.Location.Y + IndividualValue.Height) + (5 * heightscale))
            Dim SelectedListList As New ListBoxControl
            BorderBox.Controls.Add(SelectedListList)
            SelectedListList.Width = WizardControl1.Width / 3.25
            SelectedListList.Height = WizardControl1.Height / 2.35
            ' The chosen list is as wide as the grid and as tall as the wizard height divided by
            ' 2.35. It sits 20 * widthscale from the group's right edge and is centred vertically,
            ' plus 5 * heightscale. With the numbers above it starts at 600 - 246 - 20 = 334
            ' across, and at 255 high its top is 180 - 127.5 + 5 = 57.5. So it lines up with the
            ' entry box rather than with the grid.
            SelectedListList.Location = New Point((BorderBox.Width - SelectedListList.Width) - (20 * widthscale), ((BorderBox.Height / 2) - (SelectedListList.Height / 2)) + (5 * heightscale))

            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If

            ' A saved Value is passed to AddCurrentValuesToSelectedList to fill the chosen list.
            ' Without a saved Value, DefaultValue is passed the same way. For a dynamic default,
            ' every row the default-value query returns is added, not only the first as in the
            ' single-value editors. VariableFilter and PreviousVariableItem play no part here, and
            ' an empty DefaultValue leaves the list empty.
            If Parameter.Value <> "" Then
                Call AddCurrentValuesToSelectedList(SelectedListList, Parameter, Parameter.Value)
            Else
                If Parameter.DefaultValue <> "" Then
                    If Parameter.DynamicDefaultValue Then
                        Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If DynamicResults.Count > 0 Then
                            Dim DynamicDefSplash As IOverlaySplashScreenHandle = Nothing
                            ' The overlay here covers only adding the rows that were already
                            ' fetched, because ProcessDefaultValueQuery has already run. An
                            ' exception while adding them is swallowed, and CloseProgressPanel is
                            ' called from both the Catch and the Finally.
                            Try
                                If (Me.Visible) Then
                                    DynamicDefSplash = ShowProgressPanel()
                                End If
                                For i = 0 To DynamicResults.Count - 1
                                    SelectedListList.Items.Add(DynamicResults.Item(i))
                                Next
                            Catch ex As Exception
                                CloseProgressPanel(DynamicDefSplash)
                            Finally
                                CloseProgressPanel(DynamicDefSplash)
                            End Try
                        End If
                    Else
                        AddCurrentValuesToSelectedList(SelectedListList, Parameter, Parameter.DefaultValue)
                    End If
                End If
            End If

            SelectedListList.Name = "SelectedList"
            ' The chosen list allows extended multi-selection, and a double-click removes items
            ' through DoubleClickRemoveListboxItem.
            SelectedListList.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
            AddHandler SelectedListList.MouseDoubleClick, AddressOf DoubleClickRemoveListboxItem
            Dim AddListBoxBtn As New SimpleButton
            AddListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(0)
            BorderBox.Controls.Add(AddListBoxBtn)
            AddListBoxBtn.Width = 24 * widthscale
            AddListBoxBtn.Height = 24 * heightscale
            ' The four buttons are centred across the group between the grid and the chosen list.
            ' Add sits 25 and add all 55 * heightscale below the grid's top. Remove all sits 80
            ' and remove 50 * heightscale above the grid's bottom.
            AddListBoxBtn.Location = New Point((BorderBox.Width / 2) - (AddListBoxBtn.Width / 2), ValueListView.Location.Y + (25 * heightscale))
            ' Dynamic parameters get AddListBoxItemBound and AddAllListBoxItemBound, and static
            ' ones get AddListBoxItem and AddAllListBoxItem. The remove buttons do not depend on
            ' Parameter.Dynamic.
            If Parameter.Dynamic Then
                AddHandler AddListBoxBtn.Click, AddressOf AddListBoxItemBound
            Else
                AddHandler AddListBoxBtn.Click, AddressOf AddListBoxItem
            End If
            Dim AddAllListBoxBtn As New SimpleButton
            AddAllListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(1)
            BorderBox.Controls.Add(AddAllListBoxBtn)
            AddAllListBoxBtn.Width = 24 * widthscale
            AddAllListBoxBtn.Height = 24 * heightscale
            AddAllListBoxBtn.Location = New Point((BorderBox.Width / 2) - (AddAllListBoxBtn.Width / 2), ValueListView.Location.Y + (55 * heightscale))
            If Parameter.Dynamic Then
                AddHandler AddAllListBoxBtn.Click, AddressOf AddAllListBoxItemBound
            Else
                AddHandler AddAllListBoxBtn.Click, AddressOf AddAllListBoxItem
            End If
            Dim RemoveListBoxBtn As New SimpleButton
            RemoveListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(2)
            BorderBox.Controls.Add(RemoveListBoxBtn)
            RemoveListBoxBtn.Width = 24 * widthscale
            RemoveListBoxBtn.Height = 24 * heightscale
            RemoveListBoxBtn.Location = New Point((BorderBox.Width / 2) - (RemoveListBoxBtn.Width / 2), (ValueListView.Location.Y + ValueListView.Height) - (50 * heightscale))
            AddHandler RemoveListBoxBtn.Click, AddressOf RemoveListboxItem

            Dim RemoveAllListBoxBtn As New SimpleButton
            RemoveAllListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(3)
            BorderBox.Controls.Add(RemoveAllListBoxBtn)
            RemoveAllListBoxBtn.Width = 24 * widthscale
            RemoveAllListBoxBtn.Height = 24 * heightscale
            RemoveAllListBoxBtn.Location = New Point((BorderBox.Width / 2) - (RemoveAllListBoxBtn.Width / 2), (ValueListView.Location.Y + ValueListView.Height) - (80 * heightscale))
            AddHandler RemoveAllListBoxBtn.Click, AddressOf RemoveAllListboxItem


            ' The whole group's bottom edge becomes the stacking position, so a following
            ' parameter starts below the group rather than below its inner controls.
            WizardPageInfo.ControlsAdded = BorderBox.Location.Y + BorderBox.Height

        ElseIf Parameter.Type = "IN No Parenthesis" Then
            ' IN No Parenthesis builds the same group, grid, chosen list and buttons as IN, with
            ' the same names, sizes and handlers.
            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)
            Dim BorderBox As New DevExpress.XtraEditors.GroupControl With {.ShowCaption = True, .Name = Parameter.Name.Replace("?", "")}
            WizardPagePanel.Controls.Add(BorderBox)
            BorderBox.AppearanceCaption.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            BorderBox.AppearanceCaption.Options.UseFont = True
            BorderBox.Width = WizardControl1.Width * 0.75
            BorderBox.Height = WizardControl1.Height * 0.6
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    BorderBox.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    BorderBox.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    BorderBox.Text = "*" & Parameter.Description
                Else
                    BorderBox.Text = Parameter.Description
                End If
            End If
            WizardPagePanel.Controls.Add(BorderBox)
            If WizardPageInfo.ControlsAdded > 0 Then
                ' After a previous control, the top is ControlsAdded + 1 + 5 * heightscale, so
                ' only the 5 is scaled. At heightscale 2 with ControlsAdded 100 that gives 111,
                ' where the IN branch gives 112.
                BorderBox.Location = New Point((WizardControl1.Width / 2) - (BorderBox.Width / 2), 1 + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                BorderBox.Location = New Point((WizardControl1.Width / 2) - (BorderBox.Width / 2), 1 * heightscale)
                FirstControl.Add(BorderBox)
            End If

            Dim ValueListView As New GridControl()
            Dim ValueListViewMain As New GridView(ValueListView)
            ValueListView.MainView = ValueListViewMain
            ValueListViewMain.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsView.ShowGroupedColumns = False
            ValueListViewMain.OptionsView.ShowGroupPanel = False
            ValueListViewMain.OptionsView.ShowIndicator = False
            ValueListViewMain.OptionsCustomization.AllowColumnMoving = False
            ValueListViewMain.OptionsCustomization.AllowGroup = False
            ValueListViewMain.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.False
            ValueListViewMain.OptionsSelection.MultiSelect = True
            ValueListViewMain.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.True
            ValueListViewMain.OptionsBehavior.Editable = False
            BorderBox.Controls.Add(ValueListView)
            ValueListView.Width = WizardControl1.Width / 3.25
            ' Unlike the "IN" branch, the group below is centred on Width rather than ClientSize.
            ValueListView.Height = (WizardControl1.Height / 2.35) - (25 * heightscale)
            ValueListView.Name = "ValueList"
            Select Case Parameter.Dynamic
                Case True
                    Dim DynamicSplash As IOverlaySplashScreenHandle = Nothing
                    Try
                        If (Me.Visible) Then
                            DynamicSplash = ShowProgressPanel()
                        End If
                        Try
                            Dim ConnectionToUse As ConnectionSchema
                            ' This branch has no GetVoVDB exit. A later job that declares the same
                            ' parameter and has a connection entry replaces an earlier job's
                            ' choice, as in the single-value branches.
                            If RunInfo.IsVoV Then
                                For iVoVJobs = 0 To RunInfo.VoV.VoVJobs.Count - 1
                                    For iParams = 0 To RunInfo.VoV.VoVJobs(iVoVJobs).Parameters.Count - 1
                                        If RunInfo.VoV.VoVJobs(iVoVJobs).Parameters(iParams).Name = Parameter.Name Then
                                            For iVoVConnectionList = 0 To RunInfo.VoV.ViewConnectionList.Count - 1
                                                Dim ConnectionSplit = Split(RunInfo.VoV.ViewConnectionList(iVoVConnectionList), "||")
                                                If ConnectionSplit(0) = Path.GetFileName(RunInfo.VoV.VoVJobs(iVoVJobs).ViewName) Then
                                                    If AppConnections.Exists(ConnectionSplit(1)) Then
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    Else
                                                        AppConnections.AddConnection(ConnectionSplit(1))
                                                        AppConnections.OpenConnection(ConnectionSplit(1))
                                                        AppConnections.SetConnection(ConnectionSplit(1))
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If
                            ConnectionToUse = AppConnections.ReturnConnection(AppConnections.SelectedConnection)
                            Dim DynamicQuery As String = Parameter.DynamicQuery
                            ConnectionToUse = ResolveDynamicQueryConnection(ConnectionToUse, DynamicQuery)
                            Dim NRRWords As New NonRangedReservedWords
                            For iNRRWord = 0 To NRRWords.ReservedWords.Count - 1
                                Dim RWordsMatch As Match = Regex.Match(DynamicQuery, NRRWords.ReservedWords(iNRRWord), RegexOptions.IgnoreCase)
                                If RWordsMatch.Success Then
                                    DynamicQuery = ReservedWords.NonRangeReservedWords(NRRWords.ReservedWords(iNRRWord), RWordsMatch.Value, Parameter, DynamicQuery, True, ConnectionToUse)
                                End If
                            Next
                            DynamicQuery = VDMMain.UpdateParameterQuery(DynamicQuery, ConnectionToUse)
                            Dim LogDQ As String = "Dynamic Query sent: " & DynamicQuery
                            If CurrentReport.RedactQuery Then
                                LogDQ = "Dynamic Query Redacted."
                            End If
                            WriteLog(ProcessID, CurrentReport.ViewName, LogDQ, False, "", "Info", 27275, ConnectionToUse, Nothing)
                            Dim ParameterValueResult As New DataTable
                            If VDMSettings.QueryDelay > 0 AndAlso FirstDynamic Then
                                Threading.Thread.Sleep(VDMSettings.QueryDelay * 1000)
                                If AppConnections.Closed(ConnectionToUse.ConnectionName) Then
                                    AppConnections.ReOpenConnection(ConnectionToUse.ConnectionName)
                                    AppConnections.ConnectionsInSearch.Add(ConnectionToUse)
                                End If
                                ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                                ConnectionToUse.DConnection.Connection.Close()
                                AppConnections.ConnectionsInSearch.Remove(ConnectionToUse)
                                WriteLog(ProcessID, CurrentReport.ViewName, "Connection Removed from In Search: " & ConnectionToUse.ConnectionName, False, "", "Info", 27896, ConnectionToUse, Nothing)
                            Else
                                ConnectionToUse.FillDetail(ParameterValueResult, DynamicQuery)
                            End If
                            If ParameterValueResult.Columns.Count = 0 Then
                                ParameterValueResult = ConnectionToUse.Result.Copy
                            End If
                            FirstDynamic = True
                            ParameterValueResult = DynamicParameterQueryMetadata.PrepareValues(ParameterValueResult, DynamicQuery)
                            ValueListView.DataSource = ParameterValueResult
                            ApplyDynamicParameterColumnCaptions(ValueListViewMain, DynamicQuery, ParameterValueResult)
                        Catch ex As Exception
                            WriteLog(ProcessID, CurrentReport.ViewName, "Error getting dynamic query for parameter. " & ex.Message, False, "", "Warning", 28895, AppConnections.ReturnConnection(AppConnections.SelectedConnection), Nothing)
                        End Try
                    Finally
                        CloseProgressPanel(DynamicSplash)
                    End Try
                Case Else
                    Dim ParameterValueTable As New DataTable
                    ParameterValueTable.Columns.Add("Value")
                    ParameterValueTable.Columns.Add("Description")
                    For i = 0 To Parameter.ValueList.Count - 1
                        Dim NewRow As DataRow = ParameterValueTable.NewRow
                        NewRow(0) = Parameter.ValueList.Item(i).Value
                        NewRow(1) = Parameter.ValueList.Item(i).Description
                        ParameterValueTable.Rows.Add(NewRow)
                    Next
                    ValueListView.DataSource = ParameterValueTable
            End Select
            AddHandler ValueListView.MouseDoubleClick, AddressOf DynamicDoubleClickAddListBoxItem
            Dim IndividualValue As New TextEdit
            BorderBox.Controls.Add(IndividualValue)
            IndividualValue.Location = New Point((20 * widthscale), ((BorderBox.Height / 2) - (WizardControl1.Height / 2.35) / 2) + (5 * heightscale))
            IndividualValue.Width = ValueListView.Width
            IndividualValue.Name = "IndividualValue"
            AddHandler IndividualValue.KeyPress, AddressOf AddIndividualItemKeyPress
            AddHandler IndividualValue.KeyDown, AddressOf TxtItems_KeyDown
            Dim AddIndividualBtn As New SimpleButton
            AddIndividualBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(4)
            AddIndividualBtn.ImageOptions.SvgImageSize = New Size(18, 18)
            BorderBox.Controls.Add(AddIndividualBtn)
            AddIndividualBtn.Width = 24 * widthscale
            AddIndividualBtn.Height = 20 * heightscale
            AddIndividualBtn.Location = New Point((BorderBox.Width / 2) - (AddIndividualBtn.Width / 2), IndividualValue.Location.Y)
            AddHandler AddIndividualBtn.Click, AddressOf AddIndividualItem
            ValueListView.Location = New Point((20 * widthscale), (IndividualValue.Location.Y + IndividualValue.Height) + (5 * heightscale))
            Dim SelectedListList As New ListBoxControl
            BorderBox.Controls.Add(SelectedListList)
            SelectedListList.Width = WizardControl1.Width / 3.25
            SelectedListList.Height = WizardControl1.Height / 2.35
            SelectedListList.Location = New Point((BorderBox.Width - SelectedListList.Width) - (20 * widthscale), ((BorderBox.Height / 2) - (SelectedListList.Height / 2)) + (5 * heightscale))
            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If
            If Parameter.Value <> "" Then
                Call AddCurrentValuesToSelectedList(SelectedListList, Parameter, Parameter.Value)
            Else
                If Parameter.DefaultValue <> "" Then
                    If Parameter.DynamicDefaultValue Then
                        Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If DynamicResults.Count > 0 Then
                            Dim DynamicDefSplash As IOverlaySplashScreenHandle = Nothing
                            Try
                                If (Me.Visible) Then
                                    DynamicDefSplash = ShowProgressPanel()
                                End If
                                For i = 0 To DynamicResults.Count - 1
                                    SelectedListList.Items.Add(DynamicResults.Item(i))
                                Next
                            Catch ex As Exception
                                CloseProgressPanel(DynamicDefSplash)
                            Finally
                                CloseProgressPanel(DynamicDefSplash)
                            End Try
                        End If
                    Else
                        AddCurrentValuesToSelectedList(SelectedListList, Parameter, Parameter.DefaultValue)

                    End If
                End If
            End If
            SelectedListList.Name = "SelectedList"
            SelectedListList.SelectionMode = Windows.Forms.SelectionMode.MultiExtended
            AddHandler SelectedListList.MouseDoubleClick, AddressOf DoubleClickRemoveListboxItem
            Dim AddListBoxBtn As New SimpleButton
            AddListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(0)
            BorderBox.Controls.Add(AddListBoxBtn)
            AddListBoxBtn.Width = 24 * widthscale
            AddListBoxBtn.Height = 24 * heightscale
            AddListBoxBtn.Location = New Point((BorderBox.Width / 2) - (AddListBoxBtn.Width / 2), ValueListView.Location.Y + (25 * heightscale))
            If Parameter.Dynamic Then
                AddHandler AddListBoxBtn.Click, AddressOf AddListBoxItemBound
            Else
                AddHandler AddListBoxBtn.Click, AddressOf AddListBoxItem
            End If

            Dim AddAllListBoxBtn As New SimpleButton
            AddAllListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(1)
            BorderBox.Controls.Add(AddAllListBoxBtn)
            AddAllListBoxBtn.Width = 24 * widthscale
            AddAllListBoxBtn.Height = 24 * heightscale
            AddAllListBoxBtn.Location = New Point((BorderBox.Width / 2) - (AddAllListBoxBtn.Width / 2), ValueListView.Location.Y + (55 * heightscale))
            If Parameter.Dynamic Then
                AddHandler AddAllListBoxBtn.Click, AddressOf AddAllListBoxItemBound
            Else
                AddHandler AddAllListBoxBtn.Click, AddressOf AddAllListBoxItem
            End If

            Dim RemoveListBoxBtn As New SimpleButton
            RemoveListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(2)
            BorderBox.Controls.Add(RemoveListBoxBtn)
            RemoveListBoxBtn.Width = 24 * widthscale
            RemoveListBoxBtn.Height = 24 * heightscale
            RemoveListBoxBtn.Location = New Point((BorderBox.Width / 2) - (RemoveListBoxBtn.Width / 2), (ValueListView.Location.Y + ValueListView.Height) - (50 * heightscale))
            AddHandler RemoveListBoxBtn.Click, AddressOf RemoveListboxItem
            Dim RemoveAllListBoxBtn As New SimpleButton
            RemoveAllListBoxBtn.ImageOptions.SvgImage = SVGParametersImageCollection.Item(3)
            BorderBox.Controls.Add(RemoveAllListBoxBtn)
            RemoveAllListBoxBtn.Width = 24 * widthscale
            RemoveAllListBoxBtn.Height = 24 * heightscale
            RemoveAllListBoxBtn.Location = New Point((BorderBox.Width / 2) - (RemoveAllListBoxBtn.Width / 2), (ValueListView.Location.Y + ValueListView.Height) - (80 * heightscale))
            AddHandler RemoveAllListBoxBtn.Click, AddressOf RemoveAllListboxItem

            WizardPageInfo.ControlsAdded = BorderBox.Location.Y + BorderBox.Height
        ElseIf Parameter.Type = "Date Time Picker" Then
            ' Date Time Picker: a DateEdit with a label. Its mask and display depend on
            ' DateTimePickerType, and its starting value follows its own order rather than the
            ' Combobox rules.
            Dim Dte As New DateEdit
            Dim DteLabel As New LabelControl
            DteLabel.AutoSizeMode = LabelAutoSizeMode.Vertical
            DteLabel.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
            DteLabel.Appearance.Options.UseFont = True

            Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
            Dim WizardPagePanel As XtraScrollableControl = GetScrollableControl(ParameterPage)

            ' The display format type is DateTime, and by default the mask is not used for
            ' display. Date and Time, Time, and Date with NLSDates switch UseMaskAsDisplayFormat
            ' on. A DateTimePickerType outside the three cases sets no mask at all.
            Dte.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
            Dte.Properties.UseMaskAsDisplayFormat = False

            Select Case Parameter.DateTimePickerType
                Case "Date"
                    ' Date mode uses the parameter's DateFormat, but VDMSettings.NLSDates replaces
                    ' it with the fixed pattern "yyyy-MM-dd" and shows the value through that
                    ' mask.
                    Dte.Properties.MaskSettings.MaskExpression = Parameter.DateFormat
                    If VDMSettings.NLSDates Then
                        Dte.Properties.MaskSettings.MaskExpression = "yyyy-MM-dd"
                        Dte.Properties.UseMaskAsDisplayFormat = True
                    End If
                Case "Date and Time"

                    ' The date and time formats are joined with one space, so "dd/MM/yyyy" and
                    ' "HH:mm" give "dd/MM/yyyy HH:mm". The Vista-style time editor is turned off.
                    Dte.Properties.MaskSettings.MaskExpression = Parameter.DateFormat + " " + Parameter.TimeFormat
                    Dte.Properties.VistaEditTime = DevExpress.Utils.DefaultBoolean.False
                    Dte.Properties.UseMaskAsDisplayFormat = True
                Case "Time"
                    ' Time mode masks to TimeFormat only and turns off CalendarDateEditing as well
                    ' as the Vista-style time editor.
                    Dte.Properties.MaskSettings.MaskExpression = Parameter.TimeFormat
                    Dte.Properties.VistaEditTime = DevExpress.Utils.DefaultBoolean.False
                    Dte.Properties.CalendarDateEditing = False
                    Dte.Properties.UseMaskAsDisplayFormat = True
            End Select

            ' The editor is added to the panel after its mask is configured. Its name, width and
            ' placement below follow the Combobox rules.
            WizardPagePanel.Controls.Add(Dte)
            WizardPagePanel.Controls.Add(DteLabel)

            Dte.Name = Parameter.Name.Replace("?", "")
            Dte.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
            DteLabel.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

            If WizardPageInfo.ControlsAdded > 0 Then
                Dte.Location = New Point((WizardControl1.Width / 2) - (Dte.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
                DteLabel.Location = New Point((WizardControl1.Width / 2) - (Dte.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded + (5 * heightscale))
            Else
                Dte.Location = New Point((WizardControl1.Width / 2) - (Dte.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded)
                DteLabel.Location = New Point((WizardControl1.Width / 2) - (Dte.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded)
                FirstControl.Add(Dte)
            End If

            If Parameter.Value = Parameter.DefaultQueryValue Then
                Parameter.Value = ""
            End If
            ' A non-empty DefaultValue is used when there is no saved Value or VariableFilter is
            ' set; under VariableFilter, PreviousVariableItem comes first.
            If Parameter.DefaultValue <> "" AndAlso (Parameter.Value = "" OrElse Parameter.VariableFilter) Then
                If Parameter.VariableFilter AndAlso Parameter.PreviousVariableItem <> "" Then
                    Dte.EditValue = Parameter.PreviousVariableItem
                Else
                    ' Unlike the Combobox branch, reserved-word expansion also runs under
                    ' VariableFilter when there is no PreviousVariableItem. A default query that
                    ' returns no rows leaves the editor empty.
                    If Parameter.DynamicDefaultValue Then
                        Dim DynamicResults As List(Of String) = ProcessDefaultValueQuery(Parameter)
                        If DynamicResults.Count > 0 Then
                            Dte.EditValue = DynamicResults.Item(0)
                        End If
                    Else
                        ' This expansion removes quotes and spaces but does not call
                        ' CheckForWRWord, so the text goes straight into the DateEdit. An
                        ' expansion of 'A B', quotes included, is shown as AB.
                        Dim RWords As New NonRangedReservedWords
                        For iRWord = 0 To RWords.ReservedWords.Count - 1
                            Dim RWordsMatch As Match = Regex.Match(Parameter.DefaultValue, RWords.ReservedWords(iRWord), RegexOptions.IgnoreCase)
                            If RWordsMatch.Success Then
                                Dim ReservedWordValue As String = ReservedWords.NonRangeReservedWords(RWords.ReservedWords(iRWord), RWordsMatch.Value, Parameter, Parameter.DefaultValue, True, Nothing)
                                ReservedWordValue = ReservedWordValue.Replace("'", "")
                                ReservedWordValue = ReservedWordValue.Replace(" ", "")
                                Dte.EditValue = ReservedWordValue
                                UseDefaultValue = False
                                Exit For
                            Else
                                UseDefaultValue = True
                            End If
                        Next

                        If UseDefaultValue Then
                            Dte.EditValue = Parameter.DefaultValue
                        End If
                    End If

                End If
            ElseIf Parameter.Value = "" Then
                ' Reached only when Value is empty and DefaultValue is empty too, because a
                ' non-empty DefaultValue would have taken the first branch. The editor therefore
                ' receives an empty string.
                Dte.EditValue = Parameter.DefaultValue
            Else
                ' A saved Value is shown with ObjectIdentifier removed for String and DateTime, as
                ' in the other editors. With VariableFilter set and an empty DefaultValue, a set
                ' Value also lands here, so the saved Value is shown and PreviousVariableItem is
                ' not consulted.
                Select Case Parameter.DataType
                    Case "None"
                        Dte.EditValue = Parameter.Value
                    Case "String"
                        If Parameter.ObjectIdentifier <> "" Then
                            Dte.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                        Else
                            Dte.EditValue = Parameter.Value
                        End If
                    Case "DateTime"
                        If Parameter.ObjectIdentifier <> "" Then
                            Dte.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                        Else
                            Dte.EditValue = Parameter.Value
                        End If
                    Case Else
                        Dte.EditValue = Parameter.Value
                End Select
            End If
            ' The label text follows the same Description, Name and "*" rule as the other editors.
            If Parameter.Description = "" Then
                If Parameter.Required = True Then
                    DteLabel.Text = "*" & Parameter.Name.Replace("?", "")
                Else
                    DteLabel.Text = Parameter.Name.Replace("?", "")
                End If
            Else
                If Parameter.Required = True Then
                    DteLabel.Text = "*" & Parameter.Description
                Else
                    DteLabel.Text = Parameter.Description
                End If
            End If

            ' The date editor's bottom edge becomes the stacking position for the next parameter
            ' on this page.
            WizardPageInfo.ControlsAdded = Dte.Location.Y + Dte.Height
        End If

    End Sub

End Class
