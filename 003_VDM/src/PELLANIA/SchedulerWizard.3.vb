' Builds the input controls for one scheduler parameter on a wizard page. A Select Case on
' View.Type picks the control set: a combo box, a single-line text box, a one-line memo with a
' side button, one of two list-to-list multi-select groups, or a date picker. Each branch places
' its controls on the page's scrollable panel below the previous parameter, reading and then
' advancing the page's ControlsAdded mark. It then sets the starting value from the saved value, a
' variable, a static default or a dynamic default, and writes a caption. Dynamic branches resolve
' View.DynamicQuery and run it on the selected connection under a wait overlay. Option Compare
' Text makes every = and Select Case string test here case-insensitive, while String.Replace and
' Contains stay case-sensitive.
Option Compare Text

Imports System.Text.RegularExpressions

Namespace PELLANIA
Partial Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Adds one parameter's controls to wizard_page, whose entries in getWizardPageInfo and
    ''' wizardPageControls must already exist. Callers must add parameters in display order, because
    ''' each call stacks its controls under whatever the page's ControlsAdded mark says is the
    ''' lowest control so far. A View.Type that matches none of the cases adds nothing and leaves
    ''' the mark unchanged.
    ''' </summary>
    Private Sub addWizardParameter(View As ViewParameter, wizard_page As DevExpress.XtraWizard.WizardPage)
        ' Only the date branch sets or reads this flag. It starts False on each call because
        ' Visual Basic initialises locals.
        Dim IsSetByDefaultVar As Boolean
        ' The case labels are compared case-insensitively because of Option Compare Text, so a
        ' type that differs only in letter case still selects its branch.
        Select Case View.Type
            Case L(158879)
                'create new controls
                Dim SVGcombo As New DevExpress.XtraEditors.ComboBoxEdit
                Dim SVGgroup As New DevExpress.XtraEditors.LabelControl
                ' info carries the page's ControlsAdded mark, the Y of the bottom edge of the
                ' lowest control placed so far, and zero while the page is empty.
                Dim info = getWizardPageInfo(wizard_page)
                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)
                'add controls to panel 
                panel.Controls.Add(SVGcombo)
                panel.Controls.Add(SVGgroup)
                ' Replace removes every case-sensitive occurrence of L(14732) from the parameter
                ' name. The caption below uses the same stripped name when there is no
                ' description.
                SVGcombo.Name = View.Name.Replace(L(14732), "")
                ' The editor and its label take three quarters of the wizard width. With a wizard
                ' 800 wide, both are 600 wide, and the X below is 400 - 300 = 100, which centres
                ' them.
                SVGcombo.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                SVGgroup.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

                'ตำแหน่งของ Parameter
                If info.ControlsAdded > 0 Then
                    ' The label sits 5 zoomed units and the editor 20 zoomed units below the mark,
                    ' and the extra 5 zoomed units keep a gap from the previous parameter. With
                    ' _zoomfactor 1 and a mark of 40, the label lands at Y 50 and the editor at Y
                    ' 65.
                    SVGcombo.Location = (New Point((WizardControl1.Width / 2) - (SVGcombo.Width / 2), 20 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGcombo.Width / 2), 5 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                Else
                    ' On an empty page there is no extra gap, so with _zoomfactor 1 the label
                    ' lands at Y 5 and the combo at Y 20.
                    SVGcombo.Location = (New Point((WizardControl1.Width / 2) - (SVGcombo.Width / 2), 20 * _zoomfactor + info.ControlsAdded))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGcombo.Width / 2), 5 * _zoomfactor + info.ControlsAdded))
                    ' Only the control that opens a page reaches _controlList, because later
                    ' parameters come in with a non-zero mark.
                    Me._controlList.Add(SVGcombo)
                End If
                'fill parameters
                If View.Value = "" And Not View.VariableFilter Then
                    If View.DynamicDefaultValue Then
                        Dim defaultList = DynamicDefaultValueList(View)
                        If defaultList.Count > 0 Then SVGcombo.EditValue = defaultList(0)
                    Else
                        SVGcombo.EditValue = View.DefaultValue
                    End If
                Else
                    If View.VariableFilter Then ' ค่าของ Parameter จากตัวแปร
                        If View.PreviousVariableItem = "" Then
                            ' The saved value holds a variable's statement, so the combo shows the
                            ' name of the job variable whose Statement equals it. The loop has no
                            ' early exit, so when several variables match, the last one wins. When
                            ' none match, the combo stays blank.
                            For j = 0 To CurrentJob.VariableFilters.Count - 1
                                If View.Value = CurrentJob.VariableFilters(j).Statement Then
                                    SVGcombo.EditValue = CurrentJob.VariableFilters(j).Name 'ชื่อของ Variable
                                End If
                            Next
                        Else
                            SVGcombo.EditValue = View.PreviousVariableItem
                        End If
                    Else
                        ' L(83606) and any unlisted data type show the saved value unchanged. Only
                        ' L(83673) and L(2865) strip the object identifier.
                        Select Case View.DataType
                            Case L(83606)
                                SVGcombo.EditValue = View.Value
                            Case L(83673)
                                ' Every occurrence of ObjectIdentifier is removed,
                                ' case-sensitively. With identifier "#" and a saved value "#42#",
                                ' the combo shows "42". An empty identifier skips Replace, which
                                ' cannot take an empty search string.
                                If View.ObjectIdentifier <> "" Then
                                    SVGcombo.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGcombo.EditValue = View.Value
                                End If
                            Case L(2865)
                                If View.ObjectIdentifier <> "" Then
                                    SVGcombo.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGcombo.EditValue = View.Value
                                End If
                            Case Else
                                SVGcombo.EditValue = View.Value
                        End Select
                    End If
                End If
                'check the group label
                If View.Description = "" Then
                    ' A required parameter gets L(97826) put in front of its caption. A
                    ' description, when present, replaces the stripped name as the caption text.
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else
                        SVGgroup.Text = View.Name.Replace(L(14732), "")
                    End If
                Else
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Description
                    Else
                        SVGgroup.Text = View.Description
                    End If
                End If

                ' A static combo lists each ValueList entry's Value in list order. The items are
                ' added after EditValue was set, so the starting value is not taken from this
                ' list.
                If View.Dynamic = False Then
                    For i = 0 To View.ValueList.Count - 1
                        SVGcombo.Properties.Items.Add(View.ValueList(i).Value)
                    Next
                Else
                    If View.Dynamic = True Then
                        ' The overlay handle is declared outside the Try so the outer Finally can
                        ' close it on every exit, including when the query or the log call fails.
                        Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                        Try
                            LongDialog = FireLongOperationDialogSplash() 'wait
                            Try
                                ' The query runs on whatever connection ConnectionsManager has
                                ' selected at this moment. This branch never switches it, unlike
                                ' the text branch.
                                Dim cs As ConnectionSchema = ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection)
                                Dim sqlquery As String = View.DynamicQuery
                                Dim rw As New ReservedWords
                                For i = 0 To rw.ReservedWords.Count - 1 'DoNotResolve each reserved word in query
                                    ' The While re-tests the same pattern after each replacement,
                                    ' so it ends only once ReplaceReservedWord returns text in
                                    ' which the pattern no longer matches. Each reserved word is
                                    ' cleared fully before the next is tried.
                                    While Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                        Dim p As Match = Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                                        If p.Success Then sqlquery = ReplaceReservedWord(rw.ReservedWords(i), p.Value, View, sqlquery, True)
                                    End While
                                Next
                                ' Parameter placeholders are resolved only after every reserved
                                ' word has been handled, so the text passed to
                                ' UpdateParameterQuery has already been through
                                ' ReplaceReservedWord.
                                sqlquery = UpdateParameterQuery(sqlquery) 'resolve parameters in query

                                Dim dt As New DataTable
                                ' The pause of QueryDelay seconds is taken only while _drawGraph
                                ' is True. Within this method _drawGraph is only ever set to True
                                ' after a fill, so a dynamic query that runs after one of these
                                ' fills waits first. With QueryDelay 2, the thread sleeps 2000 ms.
                                If UserPreferences.QueryDelay > 0 AndAlso _drawGraph = True Then
                                    System.Threading.Thread.Sleep(UserPreferences.QueryDelay * 1000)
                                    ' A closed connection is reopened and registered in
                                    ' ConnectionsInSearch only for the length of the fill. The
                                    ' close and the Remove below run in Finally, so they happen
                                    ' even when FillDetail throws.
                                    If ConnectionsManager.Closed(cs.ConnectionName) Then
                                        Dim opencon As Boolean = ConnectionsManager.ReOpenConnection(cs.ConnectionName)
                                        ConnectionsManager.ConnectionsInSearch.Add(cs)
                                    End If
                                    Try
                                        cs.FillDetail(dt, sqlquery)
                                    Finally


                                        ' The method named by L(38566) is invoked late-bound on
                                        ' the underlying connection object once the fill ends. It
                                        ' runs whether or not the connection had to be reopened
                                        ' above.
                                        Dim cv = CallByName(cs.DConnection.Connection, L(38566), CallType.Method)
                                        Dim removed As Boolean = ConnectionsManager.ConnectionsInSearch.Remove(cs)
                                    End Try
                                    ' This log entry, tagged with the connection name, is written
                                    ' only on the delayed path, after the Finally has run.
                                    Log(MLCN, MainForm.View.ViewName, L(158324) & cs.ConnectionName, False, "", L(12980), 27893, cs)
                                Else
                                    ' Without a delay setting, the fill runs directly, with no
                                    ' reopen check and no late-bound call afterwards.
                                    cs.FillDetail(dt, sqlquery)
                                End If
                                ' When FillDetail leaves the local table without columns, a copy
                                ' of the connection's Result table is used instead. The copy keeps
                                ' later renaming and sorting off the connection's own table.
                                If dt.Columns.Count = 0 Then dt = cs.Result.Copy
                                _drawGraph = True
                                ' The first column is renamed to L(18885) whatever the query
                                ' called it. If the table still has no columns, this throws and
                                ' the Catch below logs it, leaving the combo without items.
                                dt.Columns(0).ColumnName = L(18885)

                                ' The default sort L(158627) is applied unless the upper-cased
                                ' query contains L(158610). In that case the rows keep the order
                                ' the query returned.
                                If View.DynamicQuery.ToUpper.Contains(L(158610)) Then
                                Else
                                    dt.DefaultView.Sort = L(158627)
                                End If
                                ' ToTable copies the rows in the view's sorted order into a new
                                ' table, so the loop below sees them sorted.
                                dt = dt.DefaultView.ToTable()
                                ' Each row adds the text of its first column as one combo item,
                                ' and further columns are ignored. A DBNull cell becomes an empty
                                ' item.
                                For Each row As DataRow In dt.Rows 'fill parameters
                                    'call add the item to be displayed in the combo box
                                    SVGcombo.Properties.Items.Add(row.Item(0).ToString)
                                Next
                            Catch ex As Exception
                                ' Any failure in resolving, filling or shaping the result is
                                ' logged with its message and the selected connection. The combo
                                ' keeps whatever items it had, which is none here.
                                Log(MLCN, MainForm.View.ViewName, L(158646) & ex.Message, False, "", L(15591), 28993, ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection))
                            End Try
                        Finally
                            ' Closes the overlay opened above, whether the inner block finished or
                            ' failed.
                            FinallyCloseLongOperationDialog(LongDialog)
                        End Try
                    End If
                End If
                ' Advances the page mark to the bottom of the combo. With the combo at Y 20 and 20
                ' high, the mark becomes 40, and the next parameter starts from there.
                info.ControlsAdded = SVGcombo.Location.Y + SVGcombo.Height


            ' The text branch lays out and fills its starting value like the combo branch. Its
            ' dynamic query supplies a fallback value instead of a list of choices.
            Case L(18885)
                'create new controls
                Dim SVGtext As New DevExpress.XtraEditors.TextEdit
                Dim SVGgroup As New DevExpress.XtraEditors.LabelControl
                Dim info = getWizardPageInfo(wizard_page)
                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)
                'add controls to panel 
                panel.Controls.Add(SVGtext)
                panel.Controls.Add(SVGgroup)
                SVGtext.Name = View.Name.Replace(L(14732), "")
                SVGtext.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                SVGgroup.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

                'ตำแหน่งของ Parameter
                If info.ControlsAdded > 0 Then
                    SVGtext.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 20 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 5 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                Else
                    SVGtext.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 20 * _zoomfactor + info.ControlsAdded))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 5 * _zoomfactor + info.ControlsAdded))
                    ' As with the combo, only a control that opens the page goes into
                    ' _controlList.
                    Me._controlList.Add(SVGtext)
                End If
                'fill parameters
                If View.Value = "" And Not View.VariableFilter Then
                    If View.DynamicDefaultValue Then
                        Dim defaultList = DynamicDefaultValueList(View)
                        If defaultList.Count > 0 Then SVGtext.EditValue = defaultList(0)
                    Else
                        SVGtext.EditValue = View.DefaultValue
                    End If
                Else
                    If View.VariableFilter Then ' ค่าของ Parameter จากตัวแปร
                        ' Unlike the combo, there is no lookup among the job's variables: the
                        ' remembered variable item is shown as it stands, even when it is empty.
                        SVGtext.EditValue = View.PreviousVariableItem 'ชื่อของ Variable
                    Else
                        Select Case View.DataType
                            Case L(83606)
                                SVGtext.EditValue = View.Value
                            Case L(83673)
                                If View.ObjectIdentifier <> "" Then
                                    SVGtext.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGtext.EditValue = View.Value
                                End If
                            Case L(2865)
                                If View.ObjectIdentifier <> "" Then
                                    SVGtext.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGtext.EditValue = View.Value
                                End If
                            Case Else
                                SVGtext.EditValue = View.Value
                        End Select
                    End If
                End If
                ' A static text parameter takes no list, so its value stays as set above.
                If View.Dynamic = False Then
                ElseIf View.Dynamic = True Then
                    Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                    Try
                        LongDialog = FireLongOperationDialogSplash() 'wait
                        Try
                            ' When a view of views is loaded, the connection is switched first.
                            ' For each job with a parameter of the same name, the entry in
                            ' ViewConnectionList whose first part equals the job's view file name
                            ' selects the connection named in its second part. A connection not
                            ' yet known is added and opened before it is selected.
                            If MainForm.IsVoV = True Then
                                ' Only the inner loops exit early; this outer loop keeps going.
                                ' When several jobs carry the parameter, the last matching one
                                ' decides the selected connection, and that choice stays in
                                ' ConnectionsManager after this method returns.
                                For vi = 0 To MainForm.VoV.VoVJobs.Count - 1
                                    For p = 0 To MainForm.VoV.VoVJobs(vi).Parameters.Count - 1
                                        If MainForm.VoV.VoVJobs(vi).Parameters(p).Name = View.Name Then
                                            For j = 0 To MainForm.VoV.ViewConnectionList.Count - 1
                                                ' Each entry is split on L(18973). An entry without
                                                ' that separator has no second part, so reading it
                                                ' throws, and the Catch below logs the error while
                                                ' the text keeps its value.
                                                Dim strarray() As String = Split(MainForm.VoV.ViewConnectionList(j), L(18973))
                                                ' The comparison uses only the file name of the
                                                ' job's ViewName and ignores letter case.
                                                If strarray(0) = System.IO.Path.GetFileName(MainForm.VoV.VoVJobs(vi).ViewName) Then
                                                    If ConnectionsManager.Exists(strarray(1)) Then
                                                        ConnectionsManager.SetConnection(strarray(1))
                                                    Else
                                                        ConnectionsManager.AddConnection(strarray(1))
                                                        ConnectionsManager.OpenConnection(strarray(1))
                                                        ConnectionsManager.SetConnection(strarray(1))
                                                    End If
                                                    ' Leaves only the scan of connection entries. The
                                                    ' Exit For after it then stops the scan of this
                                                    ' job's parameters.
                                                    Exit For
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If
                            ' The schema is read after the possible switch above, so it is the
                            ' connection just selected or the one selected before.
                            Dim cs As ConnectionSchema = ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection)
                            Dim sqlquery As String = View.DynamicQuery
                            Dim rw As New ReservedWords
                            For i = 0 To rw.ReservedWords.Count - 1 'DoNotResolve each reserved word in query
                                While Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                    Dim p As Match = Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                                    If p.Success Then sqlquery = ReplaceReservedWord(rw.ReservedWords(i), p.Value, View, sqlquery, True)
                                End While
                            Next
                            ' This branch calls the module-qualified UpdateParameterQuery. The
                            ' other branches call it without qualification.
                            sqlquery = PELLANIAMain.UpdateParameterQuery(sqlquery) 'resolve parameters in query

                            ' The log line carries the fully resolved query text, prefixed with
                            ' L(158522). When the view's RedactQuery is set, the whole line is
                            ' replaced with the fixed text L(158563), so the query never reaches
                            ' the log.
                            Dim CustomQuery As String = L(158522) & sqlquery

                            If MainForm.View.RedactQuery = True Then CustomQuery = L(158563)
                            Log(MLCN, MainForm.View.ViewName, CustomQuery, False, "", L(12980), 27273, cs)

                            Dim dt As New DataTable
                            ' Same delay, reopen and late-bound call as in the combo branch. Here
                            ' the result of removing the connection from ConnectionsInSearch is
                            ' not kept.
                            If UserPreferences.QueryDelay > 0 AndAlso _drawGraph = True Then
                                System.Threading.Thread.Sleep(UserPreferences.QueryDelay * 1000)
                                If ConnectionsManager.Closed(cs.ConnectionName) Then
                                    Dim opencon As Boolean = ConnectionsManager.ReOpenConnection(cs.ConnectionName)
                                    ConnectionsManager.ConnectionsInSearch.Add(cs)
                                End If


                                Try
                                    cs.FillDetail(dt, sqlquery)
                                Finally
                                    Dim cv = CallByName(cs.DConnection.Connection, L(38566), CallType.Method)
                                    ConnectionsManager.ConnectionsInSearch.Remove(cs)
                                End Try
                                Log(MLCN, MainForm.View.ViewName, L(158324) & cs.ConnectionName, False, "", L(12980), 27893, cs)
                            Else
                                cs.FillDetail(dt, sqlquery)
                            End If
                            ' Same fallback to a copy of the connection's Result when the fill
                            ' produced no columns.
                            If dt.Columns.Count = 0 Then dt = cs.Result.Copy
                            _drawGraph = True
                            ' If even the fallback table has no columns, this line throws and the
                            ' Catch below logs it before any value is set.
                            dt.Columns(0).ColumnName = L(18885)

                            ' The sort decision is the same as in the combo branch and tests the
                            ' original DynamicQuery, not the resolved text.
                            If View.DynamicQuery.ToUpper.Contains(L(158610)) Then
                            Else
                                dt.DefaultView.Sort = L(158627)
                            End If


                            ' The sort matters here because only the first row is used, so the
                            ' sort decides which value can become the text.
                            dt = dt.DefaultView.ToTable()


                            ' The first value in the result becomes the text only when there is no
                            ' static default, no saved value and no variable. An empty result
                            ' leaves the text as it was.
                            If dt.Rows.Count > 0 Then
                                If View.DefaultValue = "" AndAlso View.Value = "" AndAlso Not View.VariableFilter Then
                                    SVGtext.EditValue = dt.Rows(0).Item(0).ToString
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure is logged and leaves the text with the value chosen before
                            ' the query ran.
                            Log(MLCN, MainForm.View.ViewName, L(158646) & ex.Message, False, "", L(15591), 28893, ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection))
                        End Try

                    Finally
                        FinallyCloseLongOperationDialog(LongDialog)
                    End Try
                End If


                ' The caption follows the same rules as in the combo branch. It is written after
                ' the query, which does not change the layout because the label width was already
                ' fixed.
                If View.Description = "" Then
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else
                        SVGgroup.Text = View.Name.Replace(L(14732), "")
                    End If
                Else
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Description
                    Else
                        SVGgroup.Text = View.Description
                    End If
                End If

                ' Advances the page mark to the bottom of the text box.
                info.ControlsAdded = SVGtext.Location.Y + SVGtext.Height

                'multiple items
            Case L(156627)
                'create new controls
                Dim SVGtext As New DevExpress.XtraEditors.MemoEdit
                ' In the memo branch the memo, its caption and a small button are placed side by
                ' side. There is no dynamic-query path, so DynamicQuery and Dynamic play no part
                ' in its contents.
                Dim SVGgroup As New DevExpress.XtraEditors.LabelControl
                Dim info = getWizardPageInfo(wizard_page)


                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)
                ' A fresh TextEdit is created only to read its default height, so the memo starts
                ' one text line tall. That TextEdit is never placed on the panel.
                Dim query As DevExpress.XtraEditors.TextEdit = New DevExpress.XtraEditors.TextEdit : SVGtext.Height = query.Height
                panel.Controls.Add(SVGtext)
                panel.Controls.Add(SVGgroup)
                Dim SVGFolderButton As New DevExpress.XtraEditors.SimpleButton()
                SVGFolderButton.Width = 20
                ' The button matches the memo's height, so both share one row.
                SVGFolderButton.Height = SVGtext.Height
                SVGFolderButton.Text = L(137950)
                panel.Controls.Add(SVGFolderButton)
                SVGtext.Name = View.Name.Replace(L(14732), "")
                ' The button's name is L(158896) followed by the memo's name, which ties each
                ' button to exactly one memo on the page.
                SVGFolderButton.Name = L(158896) & SVGtext.Name

                SVGtext.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                SVGgroup.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

                'ตำแหน่งของ Parameter /'multiple items'
                If info.ControlsAdded > 0 Then
                    SVGtext.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 20 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 5 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                Else
                    SVGtext.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 20 * _zoomfactor + info.ControlsAdded))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGtext.Width / 2), 5 * _zoomfactor + info.ControlsAdded))
                    Me._controlList.Add(SVGtext)
                End If

                ' The memo is centred at full width first and then shortened by 30, freeing room
                ' for the 20-wide button and a 10 gap. With a 600-wide memo at X 100, the memo
                ' ends at 670 and the button spans 680 to 700, the memo's original right edge.
                SVGtext.Width -= 30
                SVGFolderButton.Top = SVGtext.Top
                SVGFolderButton.Left = SVGtext.Left + SVGtext.Width + 10
                ' All memo buttons share the MemoEditorButtons handler.
                AddHandler SVGFolderButton.Click, AddressOf MemoEditorButtons
                ' The starting value follows the same rules as the text branch: defaults when
                ' nothing is saved, the remembered variable item for variables, and otherwise the
                ' saved value shaped by its data type.
                If View.Value = "" And Not View.VariableFilter Then
                    If View.DynamicDefaultValue Then
                        Dim defaultList = DynamicDefaultValueList(View)
                        If defaultList.Count > 0 Then SVGtext.EditValue = defaultList(0)
                    Else
                        SVGtext.EditValue = View.DefaultValue
                    End If
                Else
                    If View.VariableFilter Then ' ค่าของ Parameter จากตัวแปร
                        SVGtext.EditValue = View.PreviousVariableItem 'ชื่อของ Variable
                    Else
                        Select Case View.DataType
                            Case L(83606)
                                SVGtext.EditValue = View.Value
                            Case L(83673)
                                If View.ObjectIdentifier <> "" Then
                                    SVGtext.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGtext.EditValue = View.Value
                                End If
                            Case L(2865)
                                If View.ObjectIdentifier <> "" Then
                                    SVGtext.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGtext.EditValue = View.Value
                                End If
                            Case Else
                                SVGtext.EditValue = View.Value
                        End Select
                    End If
                End If
                If View.Description = "" Then
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else
                        SVGgroup.Text = View.Name.Replace(L(14732), "")
                    End If
                Else
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Description
                    Else
                        SVGgroup.Text = View.Description
                    End If
                End If

                ' The mark advances by the memo's height alone, because the button sits on the
                ' same row and is no taller.
                info.ControlsAdded = SVGtext.Location.Y + SVGtext.Height

                'multiple select items
            Case L(158903)
                'create new controls 
                Dim info = getWizardPageInfo(wizard_page)
                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)
                ' This multi-select branch draws a captioned group, three quarters of the wizard
                ' wide and half as tall. It holds a search box and a source grid on the left, a
                ' list of chosen values on the right, and buttons between them.
                Dim panelg As New DevExpress.XtraEditors.GroupControl

                panelg.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                panelg.Height = WizardControl1.Height / 2
                panelg.ShowCaption = True
                panelg.Name = View.Name.Replace(L(14732), "")
                ' SVGgroup is only a second name for the same group, so the caption code below
                ' matches the label code of the other branches.
                Dim SVGgroup As DevExpress.XtraEditors.GroupControl = panelg
                'group
                If View.Description = "" Then
                    If View.Required Then : SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else : SVGgroup.Text = View.Name.Replace(L(14732), "") : End If
                Else
                    If View.Required Then : SVGgroup.Text = L(97826) & View.Description
                    Else : SVGgroup.Text = View.Description : End If
                End If
                panel.Controls.Add(SVGgroup)

                If info.ControlsAdded > 0 Then
                    ' The 1 and the 5 are both scaled by _zoomfactor here. With _zoomfactor 2 and
                    ' a mark of 100, the group lands at Y 112.
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGgroup.Width / 2), 1 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                Else
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGgroup.Width / 2), 1 * _zoomfactor))
                    ' The group, not a single editor, goes into _controlList when it opens the
                    ' page.
                    Me._controlList.Add(SVGgroup)
                End If
                'component grid
                Dim gc As New DevExpress.XtraGrid.GridControl
                ' The grid is read-only and allows several rows to be selected at once. It has no
                ' grouping, column moving or indicator column, so values can only be moved to the
                ' chosen list through the buttons and handlers wired below.
                Dim gr As New DevExpress.XtraGrid.Views.Grid.GridView(gc)
                gc.MainView = gr
                gr.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowGroupedColumns = False
                gr.OptionsView.ShowGroupPanel = False
                gr.OptionsView.ShowIndicator = False
                gr.OptionsSelection.MultiSelect = True
                gr.OptionsCustomization.AllowColumnMoving = False
                gr.OptionsCustomization.AllowGroup = False
                gr.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
                gr.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsBehavior.Editable = False

                SVGgroup.Controls.Add(gc)
                ' The grid takes 1/3.25 of the wizard width and the scaled height minus 25 zoomed
                ' units. With a wizard 800 by 600 and _zoomfactor 1, that gives 246 by 230.
                gc.Width = WizardControl1.Width / 3.25
                gc.Height = (WizardControl1.Height / 2.35 - (25 * _zoomfactor))
                ' The grid, search box and chosen list get fixed names, not names built from the
                ' parameter. Two multi-select groups on one page therefore hold controls with
                ' equal names, set apart only by their parent group.
                gc.Name = L(158908)


                ' A static list becomes a two-column table: column 0 holds each ValueList entry's
                ' Value and column 1 its Description, under the names L(18885) and L(121963).
                If View.Dynamic = False Then
                    Dim dtMultipleSelect As DataTable = New DataTable
                    dtMultipleSelect.Columns.Add(L(18885))
                    dtMultipleSelect.Columns.Add(L(121963))
                    For i = 0 To View.ValueList.Count - 1
                        Dim dr As DataRow = dtMultipleSelect.NewRow
                        dr(0) = View.ValueList(i).Value
                        dr(1) = View.ValueList(i).Description
                        dtMultipleSelect.Rows.Add(dr)
                    Next
                    gc.DataSource = dtMultipleSelect

                Else
                    ' The query pipeline matches the combo branch, with one change: when the query
                    ' contains L(158610), the first column is neither renamed nor sorted and keeps
                    ' the name the query gave it.
                    If View.Dynamic = True Then
                        Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                        Try
                            LongDialog = FireLongOperationDialogSplash() 'wait
                            Try
                                Dim cs As ConnectionSchema = ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection)
                                Dim sqlquery As String = View.DynamicQuery
                                Dim rw As New ReservedWords
                                For i = 0 To rw.ReservedWords.Count - 1 'DoNotResolve each reserved word in query
                                    While Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                        Dim p As Match = Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                                        If p.Success Then sqlquery = ReplaceReservedWord(rw.ReservedWords(i), p.Value, View, sqlquery, True)
                                    End While
                                Next
                                sqlquery = UpdateParameterQuery(sqlquery) 'resolve parameters in query

                                Dim dt As New DataTable
                                If UserPreferences.QueryDelay > 0 AndAlso _drawGraph = True Then
                                    System.Threading.Thread.Sleep(UserPreferences.QueryDelay * 1000)
                                    If ConnectionsManager.Closed(cs.ConnectionName) Then
                                        Dim opencon As Boolean = ConnectionsManager.ReOpenConnection(cs.ConnectionName)
                                        ConnectionsManager.ConnectionsInSearch.Add(cs)
                                    End If
                                    Try
                                        cs.FillDetail(dt, sqlquery)
                                    Finally
                                        Dim cv = CallByName(cs.DConnection.Connection, L(38566), CallType.Method)
                                        Dim removed As Boolean = ConnectionsManager.ConnectionsInSearch.Remove(cs)
                                    End Try
                                    Log(MLCN, MainForm.View.ViewName, L(158324) & cs.ConnectionName, False, "", L(12980), 27895, cs)
                                Else
                                    cs.FillDetail(dt, sqlquery)
                                End If
                                If dt.Columns.Count = 0 Then dt = cs.Result.Copy
                                _drawGraph = True
                                If View.DynamicQuery.ToUpper.Contains(L(158610)) Then
                                Else
                                    dt.Columns(0).ColumnName = L(18885)
                                    dt.DefaultView.Sort = L(158627)
                                End If
                                dt = dt.DefaultView.ToTable()
                                ' The grid shows every column of the result. If anything above
                                ' throws, no DataSource is set and the grid stays empty.
                                gc.DataSource = dt 'if dynamic
                            Catch ex As Exception

                                Log(MLCN, MainForm.View.ViewName, L(158646) & ex.Message, False, "", L(15591), 28994, ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection))
                            End Try
                        Finally
                            FinallyCloseLongOperationDialog(LongDialog)
                        End Try
                    End If
                End If


                ' Double-clicking the grid goes to SVGParameterGridDoubleClick. The buttons below
                ' offer the same kinds of moves.
                AddHandler gc.MouseDoubleClick, AddressOf SVGParameterGridDoubleClick

                Dim SearchFilter As New DevExpress.XtraEditors.TextEdit
                SVGgroup.Controls.Add(SearchFilter)
                ' The search box sits at the top of a block as tall as the chosen list, centred in
                ' the group. With a 300-high group and a wizard 600 high, its Y is 150 - 127.7 +
                ' 5, which rounds to 27 at _zoomfactor 1. Horizontal offsets here scale by
                ' _taborder, vertical ones by _zoomfactor.
                SearchFilter.Location = (New Point((20 * _taborder), ((SVGgroup.Height / 2) - ((WizardControl1.Height / 2.35) / 2)) + (5 * _zoomfactor)))
                SearchFilter.Width = gc.Width
                SearchFilter.Name = L(158927)
                AddHandler SearchFilter.KeyPress, AddressOf SVGParameterSearchKeyPress
                AddHandler SearchFilter.KeyDown, AddressOf SVGParameterSearchToolTip

                Dim FilterButton As New DevExpress.XtraEditors.SimpleButton
                ' Images 0 to 4 of SVGParametersImageCollection go to the add, add-all,
                ' select/deselect, menu and filter buttons, so that collection must hold at least
                ' five images.
                FilterButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                FilterButton.ImageOptions.SvgImageSize = New System.Drawing.Size(18, 18)
                SVGgroup.Controls.Add(FilterButton)
                FilterButton.Width = 24 * _taborder
                FilterButton.Height = 20 * _zoomfactor
                ' The filter button is centred across the group, level with the search box.
                FilterButton.Location = (New Point((SVGgroup.Width / 2) - (FilterButton.Width / 2), SearchFilter.Location.Y))
                AddHandler FilterButton.Click, AddressOf SVGParameterFilterButtonInMultiSelect

                ' The grid is placed after the search box exists, because its Y is the search
                ' box's bottom plus 5 zoomed units.
                gc.Location = (New Point(20 * _taborder, SearchFilter.Location.Y + SearchFilter.Height + (5 * _zoomfactor)))
                Dim CheckSelectedList As New DevExpress.XtraEditors.ListBoxControl
                SVGgroup.Controls.Add(CheckSelectedList)
                CheckSelectedList.Width = WizardControl1.Width / 3.25
                CheckSelectedList.Height = WizardControl1.Height / 2.35
                ' The chosen list sits against the right edge with a 20 times _taborder margin and
                ' is centred vertically. With a 600-wide group and a 246-wide list at _taborder 1,
                ' its X is 334.
                CheckSelectedList.Location = (New Point(SVGgroup.Width - CheckSelectedList.Width - (20 * _taborder), ((SVGgroup.Height / 2) - (CheckSelectedList.Height / 2)) + (5 * _zoomfactor)))
                ' A saved value equal to DefaultQueryValue, ignoring case, is cleared on the View
                ' itself. The change therefore outlives this call, and the defaults below take
                ' over.
                If View.Value = View.DefaultQueryValue Then View.Value = ""
                ' Saved values win over defaults. When both Value and DefaultValue are empty, the
                ' chosen list starts empty.
                If View.Value <> "" Then
                    SVGParameterMultiSelectShowSelectedItems(CheckSelectedList, View, View.Value)
                ElseIf View.DefaultValue <> "" Then
                    ' Unlike the single-value branches, the dynamic default is consulted only when
                    ' DefaultValue itself is not empty.
                    If View.DynamicDefaultValue = True Then
                        Dim defaultList = DynamicDefaultValueList(View)
                        If defaultList.Count > 0 Then
                            Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                            Try
                                Try
                                    LongDialog = FireLongOperationDialogSplash() 'wait
                                    ' Every entry of the dynamic default list is added to the
                                    ' chosen list in order, not just the first one.
                                    For i = 0 To defaultList.Count - 1
                                        Dim it = CheckSelectedList.Items.Add(defaultList(i))
                                    Next
                                Catch ex As Exception
                                    FinallyCloseLongOperationDialog(LongDialog)
                                End Try
                            Finally
                                FinallyCloseLongOperationDialog(LongDialog)
                            End Try
                        End If
                    Else
                        SVGParameterMultiSelectShowSelectedItems(CheckSelectedList, View, View.DefaultValue)
                    End If
                End If
                ' The chosen list's name is set only after it has been filled.
                CheckSelectedList.Name = L(157912)
                ' MultiExtended lets the user pick ranges with Shift and scattered items with
                ' Ctrl.
                CheckSelectedList.SelectionMode = SelectionMode.MultiExtended
                AddHandler CheckSelectedList.MouseDoubleClick, AddressOf SVGMultiSelectedHandleDoubleClick

                Dim AddSelectedButton As New DevExpress.XtraEditors.SimpleButton
                AddSelectedButton.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                SVGgroup.Controls.Add(AddSelectedButton)
                AddSelectedButton.Width = 24 * _taborder
                AddSelectedButton.Height = 24 * _zoomfactor
                ' The add buttons sit 25 and 55 zoomed units below the grid's top, and the other
                ' two sit 50 and 80 above its bottom. All four are centred across the group.
                AddSelectedButton.Location = (New Point((SVGgroup.Width / 2) - (AddSelectedButton.Width / 2), gc.Location.Y + (25 * _zoomfactor)))
                ' Dynamic and static lists use different add handlers. The choice is fixed when
                ' the button is built, from View.Dynamic at that moment.
                If View.Dynamic Then
                    AddHandler AddSelectedButton.Click, AddressOf SVGParameterAddButtonClickEventDynamic
                Else
                    AddHandler AddSelectedButton.Click, AddressOf SVGParameterAddButtonClickEventList
                End If

                Dim AddAllSelectedButton As New DevExpress.XtraEditors.SimpleButton
                AddAllSelectedButton.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                SVGgroup.Controls.Add(AddAllSelectedButton)
                AddAllSelectedButton.Width = 24 * _taborder
                AddAllSelectedButton.Height = 24 * _zoomfactor
                AddAllSelectedButton.Location = (New Point((SVGgroup.Width / 2) - (AddAllSelectedButton.Width / 2), gc.Location.Y + (55 * _zoomfactor)))
                If View.Dynamic Then
                    AddHandler AddAllSelectedButton.Click, AddressOf SVGParameterAddAllButtonClickEventDynamic
                Else
                    AddHandler AddAllSelectedButton.Click, AddressOf SVGParameterAddAllCountriesButtonClickEventList
                End If

                Dim SelectDeselectButton As New DevExpress.XtraEditors.SimpleButton
                SelectDeselectButton.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                SVGgroup.Controls.Add(SelectDeselectButton)
                SelectDeselectButton.Width = 24 * _taborder
                SelectDeselectButton.Height = 24 * _zoomfactor
                ' Placed relative to the grid's bottom, so a taller grid moves this button down
                ' with it.
                SelectDeselectButton.Location = (New Point((SVGgroup.Width / 2) - (SelectDeselectButton.Width / 2), gc.Location.Y + gc.Height - (50 * _zoomfactor)))
                AddHandler SelectDeselectButton.Click, AddressOf SVGSelectDeselectOrInverseGrid

                Dim SelectedDateMenuButton As New DevExpress.XtraEditors.SimpleButton
                SelectedDateMenuButton.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                SVGgroup.Controls.Add(SelectedDateMenuButton)
                SelectedDateMenuButton.Width = 24 * _taborder
                SelectedDateMenuButton.Height = 24 * _zoomfactor
                SelectedDateMenuButton.Location = (New Point((SVGgroup.Width / 2) - (SelectedDateMenuButton.Width / 2), gc.Location.Y + gc.Height - (80 * _zoomfactor)))
                AddHandler SelectedDateMenuButton.Click, AddressOf ShowMMenuNormal

                ' The mark advances to the bottom of the whole group, not of any control inside
                ' it.
                info.ControlsAdded = panelg.Location.Y + panelg.Height
            ' This second multi-select type builds the same group as the one above, with two
            ' layout differences. Its gap above the group adds an unscaled 1 to the mark, and its
            ' grid height subtracts an unscaled 25.
            Case L(157937)
                'create new controls 
                Dim info = getWizardPageInfo(wizard_page)
                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)
                Dim panelg As New DevExpress.XtraEditors.GroupControl
                panelg.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                panelg.Height = WizardControl1.Height / 2
                panelg.ShowCaption = True
                panelg.Name = View.Name.Replace(L(14732), "")
                Dim SVGgroup As DevExpress.XtraEditors.GroupControl = panelg
                'group
                If View.Description = "" Then
                    If View.Required Then : SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else : SVGgroup.Text = View.Name.Replace(L(14732), "") : End If
                Else
                    If View.Required Then : SVGgroup.Text = L(97826) & View.Description
                    Else : SVGgroup.Text = View.Description : End If
                End If
                panel.Controls.Add(SVGgroup)

                If info.ControlsAdded > 0 Then
                    ' Only the 5 is scaled here. With _zoomfactor 2 and a mark of 100, the group
                    ' lands at Y 111, one unit higher than in the branch above.
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGgroup.Width / 2), (1 + info.ControlsAdded) + (5 * _zoomfactor)))
                Else
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGgroup.Width / 2), 1 * _zoomfactor))
                    ' When the group opens the page, it goes into _controlList.
                    Me._controlList.Add(SVGgroup)
                End If
                'component grid
                Dim gc As New DevExpress.XtraGrid.GridControl
                Dim gr As New DevExpress.XtraGrid.Views.Grid.GridView(gc)
                gc.MainView = gr
                gr.OptionsView.ShowHorizontalLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowVerticalLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowPreviewRowLines = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsView.ShowGroupedColumns = False
                gr.OptionsView.ShowGroupPanel = False
                gr.OptionsView.ShowIndicator = False
                gr.OptionsCustomization.AllowColumnMoving = False
                gr.OptionsCustomization.AllowGroup = False
                gr.OptionsBehavior.AllowAddRows = DevExpress.Utils.DefaultBoolean.True
                gr.OptionsSelection.MultiSelect = True
                gr.OptionsBehavior.AllowDeleteRows = DevExpress.Utils.DefaultBoolean.False
                gr.OptionsBehavior.Editable = False
                SVGgroup.Controls.Add(gc)
                gc.Width = WizardControl1.Width / 3.25
                ' At _zoomfactor 2, this grid is 25 units taller than the one built by the
                ' previous branch, because 25 is not scaled here.
                gc.Height = (WizardControl1.Height / 2.35) - 25
                gc.Name = L(158908)


                If View.Dynamic = False Then
                    'First column value is value, second column is description
                    Dim dtMultipleSelect As DataTable = New DataTable
                    ' Same two-column layout as above. The column objects are kept in variables
                    ' that nothing below reads.
                    Dim dtMultipleSelectID As DataColumn = dtMultipleSelect.Columns.Add(L(18885))
                    Dim dtMultipleSelectDesc As DataColumn = dtMultipleSelect.Columns.Add(L(121963))
                    For i = 0 To View.ValueList.Count - 1
                        Dim dr As DataRow = dtMultipleSelect.NewRow
                        dr(0) = View.ValueList(i).Value
                        dr(1) = View.ValueList(i).Description
                        dtMultipleSelect.Rows.Add(dr)
                    Next
                    gc.DataSource = dtMultipleSelect 'if not dynamic

                Else
                    If View.Dynamic = True Then
                        Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                        Try
                            LongDialog = FireLongOperationDialogSplash() 'wait
                            Try
                                Dim cs As ConnectionSchema = ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection)
                                Dim sqlquery As String = View.DynamicQuery
                                Dim rw As New ReservedWords
                                For i = 0 To rw.ReservedWords.Count - 1 'DoNotResolve each reserved word in query
                                    While Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                                        Dim p As Match = Regex.Match(sqlquery, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                                        If p.Success Then sqlquery = ReplaceReservedWord(rw.ReservedWords(i), p.Value, View, sqlquery, True)
                                    End While
                                Next
                                sqlquery = UpdateParameterQuery(sqlquery) 'resolve parameters in query

                                Dim dt As New DataTable
                                If UserPreferences.QueryDelay > 0 AndAlso _drawGraph = True Then
                                    System.Threading.Thread.Sleep(UserPreferences.QueryDelay * 1000)
                                    If ConnectionsManager.Closed(cs.ConnectionName) Then
                                        Dim opencon As Boolean = ConnectionsManager.ReOpenConnection(cs.ConnectionName)
                                        ConnectionsManager.ConnectionsInSearch.Add(cs)
                                    End If
                                    Try
                                        cs.FillDetail(dt, sqlquery)
                                    Finally
                                        Dim cv = CallByName(cs.DConnection.Connection, L(38566), CallType.Method)
                                        Dim removed As Boolean = ConnectionsManager.ConnectionsInSearch.Remove(cs)
                                    End Try
                                    Log(MLCN, MainForm.View.ViewName, L(158324) & cs.ConnectionName, False, "", L(12980), 27896, cs)
                                Else
                                    cs.FillDetail(dt, sqlquery)
                                End If
                                If dt.Columns.Count = 0 Then dt = cs.Result.Copy
                                _drawGraph = True
                                ' As in the other multi-select branch, a query containing
                                ' L(158610) keeps its own first-column name and row order.
                                If View.DynamicQuery.ToUpper.Contains(L(158610)) Then
                                Else
                                    dt.Columns(0).ColumnName = L(18885)
                                    dt.DefaultView.Sort = L(158627)
                                End If
                                dt = dt.DefaultView.ToTable()
                                ' On failure the Catch below logs the error and the grid stays
                                ' without a DataSource.
                                gc.DataSource = dt ' dynamic listbox
                            Catch ex As Exception
                                Log(MLCN, MainForm.View.ViewName, L(158646) & ex.Message, False, "", L(15591), 28995, ConnectionsManager.ReturnConnection(ConnectionsManager.SelectedConnection))
                            End Try
                        Finally
                            FinallyCloseLongOperationDialog(LongDialog)
                        End Try
                    End If
                End If


                AddHandler gc.MouseDoubleClick, AddressOf SVGParameterGridDoubleClick

                Dim SearchFilter As New DevExpress.XtraEditors.TextEdit
                SVGgroup.Controls.Add(SearchFilter)
                SearchFilter.Location = (New Point((20 * _taborder), ((SVGgroup.Height / 2) - ((WizardControl1.Height / 2.35) / 2)) + (5 * _zoomfactor)))
                SearchFilter.Width = gc.Width
                SearchFilter.Name = L(158927)
                AddHandler SearchFilter.KeyPress, AddressOf SVGParameterSearchKeyPress
                AddHandler SearchFilter.KeyDown, AddressOf SVGParameterSearchToolTip

                Dim FilterButton As New DevExpress.XtraEditors.SimpleButton
                FilterButton.ImageOptions.SvgImage = SVGParametersImageCollection(4)
                FilterButton.ImageOptions.SvgImageSize = New System.Drawing.Size(18, 18)
                SVGgroup.Controls.Add(FilterButton)
                FilterButton.Width = 24 * _taborder
                FilterButton.Height = 20 * _zoomfactor
                FilterButton.Location = (New Point((SVGgroup.Width / 2) - (FilterButton.Width / 2), SearchFilter.Location.Y))
                AddHandler FilterButton.Click, AddressOf SVGParameterFilterButtonInMultiSelect

                gc.Location = (New Point(20 * _taborder, SearchFilter.Location.Y + SearchFilter.Height + (5 * _zoomfactor)))
                Dim CheckSelectedList As New DevExpress.XtraEditors.ListBoxControl
                SVGgroup.Controls.Add(CheckSelectedList)
                CheckSelectedList.Width = WizardControl1.Width / 3.25
                CheckSelectedList.Height = WizardControl1.Height / 2.35
                CheckSelectedList.Location = (New Point(SVGgroup.Width - CheckSelectedList.Width - (20 * _taborder), ((SVGgroup.Height / 2) - (CheckSelectedList.Height / 2)) + (5 * _zoomfactor)))

                ' Same clearing rule as above: a saved value equal to DefaultQueryValue is wiped
                ' on the View before the chosen list is filled.
                If View.Value = View.DefaultQueryValue Then View.Value = ""
                If View.Value <> "" Then
                    SVGParameterMultiSelectShowSelectedItems(CheckSelectedList, View, View.Value)
                ElseIf View.DefaultValue <> "" Then
                    If View.DynamicDefaultValue = True Then
                        Dim defaultList = DynamicDefaultValueList(View)
                        If defaultList.Count > 0 Then
                            Dim LongDialog As DevExpress.XtraSplashScreen.IOverlaySplashScreenHandle = Nothing
                            Try
                                Try
                                    LongDialog = FireLongOperationDialogSplash() 'wait
                                    For i = 0 To defaultList.Count - 1
                                        Dim it = CheckSelectedList.Items.Add(defaultList(i))
                                    Next
                                Catch ex As Exception
                                    FinallyCloseLongOperationDialog(LongDialog)
                                End Try
                            Finally
                                FinallyCloseLongOperationDialog(LongDialog)
                            End Try
                        End If
                    Else
                        ' A static default is handed to SVGParameterMultiSelectShowSelectedItems,
                        ' which also receives the View.
                        SVGParameterMultiSelectShowSelectedItems(CheckSelectedList, View, View.DefaultValue)
                    End If
                End If
                CheckSelectedList.Name = L(157912)
                CheckSelectedList.SelectionMode = SelectionMode.MultiExtended
                AddHandler CheckSelectedList.MouseDoubleClick, AddressOf SVGMultiSelectedHandleDoubleClick

                Dim AddSelectedButton As New DevExpress.XtraEditors.SimpleButton
                AddSelectedButton.ImageOptions.SvgImage = SVGParametersImageCollection(0)
                SVGgroup.Controls.Add(AddSelectedButton)
                AddSelectedButton.Width = 24 * _taborder
                AddSelectedButton.Height = 24 * _zoomfactor
                AddSelectedButton.Location = (New Point((SVGgroup.Width / 2) - (AddSelectedButton.Width / 2), gc.Location.Y + (25 * _zoomfactor)))
                If View.Dynamic Then
                    AddHandler AddSelectedButton.Click, AddressOf SVGParameterAddButtonClickEventDynamic
                Else
                    AddHandler AddSelectedButton.Click, AddressOf SVGParameterAddButtonClickEventList
                End If

                Dim AddAllSelectedButton As New DevExpress.XtraEditors.SimpleButton
                AddAllSelectedButton.ImageOptions.SvgImage = SVGParametersImageCollection(1)
                SVGgroup.Controls.Add(AddAllSelectedButton)
                AddAllSelectedButton.Width = 24 * _taborder
                AddAllSelectedButton.Height = 24 * _zoomfactor
                AddAllSelectedButton.Location = (New Point((SVGgroup.Width / 2) - (AddAllSelectedButton.Width / 2), gc.Location.Y + (55 * _zoomfactor)))
                If View.Dynamic Then
                    AddHandler AddAllSelectedButton.Click, AddressOf SVGParameterAddAllButtonClickEventDynamic
                Else
                    AddHandler AddAllSelectedButton.Click, AddressOf SVGParameterAddAllCountriesButtonClickEventList
                End If

                Dim SelectDeselectButton As New DevExpress.XtraEditors.SimpleButton
                SelectDeselectButton.ImageOptions.SvgImage = SVGParametersImageCollection(2)
                SVGgroup.Controls.Add(SelectDeselectButton)
                SelectDeselectButton.Width = 24 * _taborder
                SelectDeselectButton.Height = 24 * _zoomfactor
                SelectDeselectButton.Location = (New Point((SVGgroup.Width / 2) - (SelectDeselectButton.Width / 2), gc.Location.Y + gc.Height - (50 * _zoomfactor)))
                AddHandler SelectDeselectButton.Click, AddressOf SVGSelectDeselectOrInverseGrid

                Dim SelectedDateMenuButton As New DevExpress.XtraEditors.SimpleButton
                SelectedDateMenuButton.ImageOptions.SvgImage = SVGParametersImageCollection(3)
                SVGgroup.Controls.Add(SelectedDateMenuButton)
                SelectedDateMenuButton.Width = 24 * _taborder
                SelectedDateMenuButton.Height = 24 * _zoomfactor
                SelectedDateMenuButton.Location = (New Point((SVGgroup.Width / 2) - (SelectedDateMenuButton.Width / 2), gc.Location.Y + gc.Height - (80 * _zoomfactor)))
                AddHandler SelectedDateMenuButton.Click, AddressOf ShowMMenuNormal

                ' The mark advances to the group's bottom edge.
                info.ControlsAdded = panelg.Location.Y + panelg.Height
            ' The date branch builds a date editor and its label with the same layout as the combo
            ' branch. Its default value may first be resolved from reserved words.
            Case L(158958)
                'create new controls
                Dim SVGDatePicker As New DevExpress.XtraEditors.DateEdit
                Dim SVGgroup As New DevExpress.XtraEditors.LabelControl
                Dim info = getWizardPageInfo(wizard_page)
                Dim panel As DevExpress.XtraEditors.XtraScrollableControl = wizardPageControls(wizard_page)

                ' The picker type sets the input mask. A type that matches none of the three cases
                ' leaves the editor's default mask.
                Select Case View.DateTimePickerType
                    Case L(83597) 'date
                        SVGDatePicker.Properties.MaskSettings.MaskExpression = View.DateFormat
                    Case L(157983) 'date and time
                        ' Date and time formats are joined with L(8724), the same text that is
                        ' later removed from a resolved default.
                        SVGDatePicker.Properties.MaskSettings.MaskExpression = View.DateFormat & L(8724) & View.TimeFormat
                        SVGDatePicker.Properties.VistaEditTime = False
                    Case L(100794) 'time
                        ' A time-only picker uses the fixed mask L(130986) and ignores
                        ' View.DateFormat and View.TimeFormat.
                        SVGDatePicker.Properties.MaskSettings.MaskExpression = L(130986)
                        SVGDatePicker.Properties.VistaEditTime = False
                        SVGDatePicker.Properties.CalendarDateEditing = False
                End Select

                panel.Controls.Add(SVGDatePicker)
                panel.Controls.Add(SVGgroup)

                ' The name drops L(14732) the same way as in the other branches.
                SVGDatePicker.Name = View.Name.Replace(L(14732), "")

                SVGDatePicker.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)
                SVGgroup.Width = WizardControl1.Width - (WizardControl1.Width * 0.25)

                'ตำแหน่งของ Parameter
                If info.ControlsAdded > 0 Then
                    SVGDatePicker.Location = (New Point((WizardControl1.Width / 2) - (SVGDatePicker.Width / 2), 20 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGDatePicker.Width / 2), 5 * _zoomfactor + info.ControlsAdded + (5 * _zoomfactor)))
                Else
                    SVGDatePicker.Location = (New Point((WizardControl1.Width / 2) - (SVGDatePicker.Width / 2), 20 * _zoomfactor + info.ControlsAdded))
                    SVGgroup.Location = (New Point((WizardControl1.Width / 2) - (SVGDatePicker.Width / 2), 5 * _zoomfactor + info.ControlsAdded))
                    ' When the picker opens the page, it goes into _controlList.
                    Me._controlList.Add(SVGDatePicker)
                End If
                'fill parameters
                If View.DefaultValue <> "" AndAlso View.Value = "" Then
                    Dim rw As New ReservedWords
                    For i = 0 To rw.ReservedWords.Count - 1
                        ' DefaultValue is never changed inside the loop, so it cannot end by the
                        ' pattern vanishing. It ends through the Exit For below, at the first
                        ' reserved word that matches.
                        While Regex.Match(View.DefaultValue, rw.ReservedWords(i), RegexOptions.IgnoreCase) IsNot Match.Empty
                            Dim p As Match = Regex.Match(View.DefaultValue, rw.ReservedWords(i), RegexOptions.IgnoreCase)
                            If p.Success Then
                                ' The resolved default has every L(14636) and then every L(8724)
                                ' removed, and the remaining string becomes the editor value.
                                Dim TrDefVar As String = ReplaceReservedWord(rw.ReservedWords(i), p.Value, View, View.DefaultValue, True).Replace(L(14636), "")

                                TrDefVar = TrDefVar.Replace(L(8724), "")
                                SVGDatePicker.EditValue = TrDefVar
                                IsSetByDefaultVar = True
                                ' Exit For leaves the For over reserved words, so the first word
                                ' in ReservedWords order that matches decides the value, and later
                                ' words are never tried.
                                Exit For
                            End If
                        End While
                    Next
                    ' When no reserved word matched, a dynamic default takes the first entry of
                    ' DynamicDefaultValueList, and otherwise DefaultValue is used as written.
                    If IsSetByDefaultVar = False Then
                        If View.DynamicDefaultValue Then
                            Dim defaultList = DynamicDefaultValueList(View)
                            If defaultList.Count > 0 Then SVGDatePicker.EditValue = defaultList(0)
                        Else
                            SVGDatePicker.EditValue = View.DefaultValue
                        End If
                    End If
                Else
                    ' Reached when DefaultValue is empty or a value was saved. A blank saved value
                    ' here therefore leaves the picker empty unless a dynamic default exists.
                    If View.Value = "" Then
                        If View.DynamicDefaultValue Then
                            Dim defaultList = DynamicDefaultValueList(View)
                            If defaultList.Count > 0 Then SVGDatePicker.EditValue = defaultList(0)
                        Else
                            SVGDatePicker.EditValue = View.DefaultValue
                        End If
                    Else
                        ' Saved values go through the same data-type rules as in the other
                        ' branches before they reach the date editor.
                        Select Case View.DataType
                            Case L(83606)
                                SVGDatePicker.EditValue = View.Value
                            Case L(83673)
                                If View.ObjectIdentifier <> "" Then
                                    SVGDatePicker.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGDatePicker.EditValue = View.Value
                                End If
                            Case L(2865)
                                If View.ObjectIdentifier <> "" Then
                                    SVGDatePicker.EditValue = View.Value.Replace(View.ObjectIdentifier, "")
                                Else
                                    SVGDatePicker.EditValue = View.Value
                                End If
                            Case Else
                                SVGDatePicker.EditValue = View.Value
                        End Select
                    End If
                End If
                'check the group label
                If View.Description = "" Then
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Name.Replace(L(14732), "")
                    Else
                        SVGgroup.Text = View.Name.Replace(L(14732), "")
                    End If
                Else
                    If View.Required Then
                        SVGgroup.Text = L(97826) & View.Description
                    Else
                        SVGgroup.Text = View.Description
                    End If
                End If

                ' Advances the page mark to the bottom of the date editor, ready for the next
                ' parameter.
                info.ControlsAdded = SVGDatePicker.Location.Y + SVGDatePicker.Height

        End Select
    End Sub


End Class
End Namespace
