' Collects the values a user enters on the wizard's pages and writes them into the parameters of
' CurrentReport, then starts the view search or cancels it. On Finish, UpdateParameterValues walks
' each page's editors and routes text editors and group controls to their setters. Those setters
' match a parameter by name, quote and escape the value, build IN lists, fall back to defaults and
' raise RequiredParameterMissing. UpdateReservedWordValues then expands reserved words, and only
' then is the flag checked. Option Compare Text makes every "=" string comparison here
' case-insensitive, including parameter names, types and data types.
Option Compare Text

Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DevExpress.XtraLayout.Customization
Imports DevExpress.XtraTab.ButtonPanel
Imports System.Data

Imports System.Reflection
Imports DevExpress.XtraEditors
Imports DevExpress.Utils
Imports DevExpress.XtraWizard

Partial Public Class ParameterWizard

    Private PageInfo As New List(Of WizardPageInfo)
    Private FirstControl As New List(Of System.Windows.Forms.Control)
    ''' <summary>
    ''' Cleared at the start of each finish pass, set by either setter, and read by the Finish
    ''' handler once all pages have been processed.
    ''' </summary>
    Private RequiredParameterMissing As Boolean = False
    Private FirstDynamic As Boolean = False
    ''' <summary>
    ''' Must be assigned before Finish; its Parameters are changed in place as the pages are read.
    ''' </summary>
    Public CurrentReport As ViewInfo
    ''' <summary>
    ''' Set only by PerformFinish, after the values have been stored without enforcing required
    ''' parameters.
    ''' </summary>
    Public ClosedNoParameters As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Removes any connection marker from dynamicQuery through the ByRef argument, so the caller
    ''' gets the cleaned query even when the default connection is returned.
    ''' </summary>
    Private Function ResolveDynamicQueryConnection(defaultConnection As ConnectionSchema, ByRef dynamicQuery As String) As ConnectionSchema
        Dim markerInfo As QueryConnectionMarkerInfo = QueryConnectionMarkerResolver.Parse(dynamicQuery)

        dynamicQuery = markerInfo.Query

        If Not markerInfo.HasConnectionProfile Then
            Return defaultConnection
        End If

        ' A marker that cannot be resolved does not stop the query; a warning is logged and the
        ' view's own connection is used instead.
        Try
            Return QueryConnectionMarkerResolver.ResolveConnection(defaultConnection, markerInfo, "Dynamic Query")
        Catch ex As Exception
            Dim reportName As String = If(CurrentReport Is Nothing, "", CurrentReport.ViewName)
            GlobalVars.WriteLog(GlobalVars.ProcessID, reportName, "Dynamic Query connection marker could not be resolved; using the current view connection. " & ex.Message, False, "ResolveDynamicQueryConnection", "Warning", LogEntryTypeId.DynamicQueryFailedPreview, defaultConnection, Nothing)
            Return defaultConnection
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the grid columns from the result table, then names the first column and, when the
    ''' table has a second one, the second column, using "Value" and "Description" as fallbacks.
    ''' </summary>
    Private Shared Sub ApplyDynamicParameterColumnCaptions(view As DevExpress.XtraGrid.Views.Grid.GridView, query As String, values As DataTable)
        If view Is Nothing OrElse values Is Nothing OrElse values.Columns.Count = 0 Then Return

        view.PopulateColumns()

        If view.Columns.Count > 0 Then
            view.Columns(0).Caption = DynamicParameterQueryMetadata.GetColumnCaption(query, values, 0, "Value")
        End If

        If view.Columns.Count > 1 AndAlso values.Columns.Count > 1 Then
            view.Columns(1).Caption = DynamicParameterQueryMetadata.GetColumnCaption(query, values, 1, "Description")
        End If
    End Sub

    ''' <summary>
    ''' Builds a new Font from the form font plus a DPI-dependent point delta; for example, a 9 pt
    ''' form font at heightscale 1.5 becomes 10 pt when large and 9.5 pt otherwise.
    ''' </summary>
    Private Function GetScaledParameterFont(Optional large As Boolean = False) As System.Drawing.Font
        If large Then
            Return New System.Drawing.Font(Font.FontFamily, Font.Size + GetSchedulerParameterFontPointDelta(True), Font.Style)
        Else
            Return New System.Drawing.Font(Font.FontFamily, Font.Size + GetSchedulerParameterFontPointDelta(False), Font.Style)
        End If
    End Function

    ''' <summary>
    ''' The thresholds are checked from the highest down: 1.75 or more adds 2 or 1.5 points, 1.25 or
    ''' more adds 1 or 0.5, and anything smaller adds nothing.
    ''' </summary>
    Private Function GetSchedulerParameterFontPointDelta(large As Boolean) As Single
        If GlobalVars.heightscale >= 1.75 Then
            Return If(large, 2.0F, 1.5F)
        ElseIf GlobalVars.heightscale >= 1.25 Then
            Return If(large, 1.0F, 0.5F)
        Else
            Return 0.0F
        End If
    End Function

    ''' <summary>
    ''' UseFont must be true, or the editor ignores the assigned appearance font.
    ''' </summary>
    Private Sub ApplyParameterEditorFont(editor As DevExpress.XtraEditors.BaseEdit, Optional large As Boolean = False)
        Dim font As System.Drawing.Font = GetScaledParameterFont(large)
        editor.Properties.Appearance.Options.UseFont = True
        editor.Properties.Appearance.Font = font
    End Sub

    ''' <summary>
    ''' Only direct SimpleButton children of the wizard control are restyled; buttons nested deeper
    ''' keep their font.
    ''' </summary>
    Private Sub ApplyWizardNavigationButtonStyling()
        Dim font As System.Drawing.Font = GetScaledParameterFont()
        For Each control As System.Windows.Forms.Control In WizardControl1.Controls
            If TypeOf control Is DevExpress.XtraEditors.SimpleButton Then
                Dim button As DevExpress.XtraEditors.SimpleButton = control
                button.Appearance.Options.UseFont = True
                button.Appearance.Font = font
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scales the page titles and page bodies through FontSizeDelta rather than a new Font, using
    ''' the delta GlobalVars derives from heightscale.
    ''' </summary>
    Private Sub ApplyPromptFontScaling()
        Dim scaledFontDelta As Integer = GlobalVars.GetFontSizeDelta(GlobalVars.heightscale, True)
        WizardControl1.Appearance.PageTitle.FontSizeDelta = scaledFontDelta
        WizardControl1.Appearance.PageTitle.Options.UseFont = True
        WizardControl1.Appearance.Page.FontSizeDelta = scaledFontDelta
        WizardControl1.Appearance.Page.Options.UseFont = True
    End Sub

    ''' <summary>
    ''' In API mode, cancelling shuts the main form down. Otherwise the main form's loading and
    ''' search flags are cleared so it does not stay busy, and only this wizard closes.
    ''' </summary>
    Private Sub WizardControl1_CancelClick(ByVal sender As Object, ByVal e As CancelEventArgs) Handles WizardControl1.CancelClick
        If GlobalVars.RunningAPI = True Then
            GlobalVars.CloseVDM = True
            VDMMain.Close()
        Else
            GlobalVars.AppConnections.MainLoading = False
            GlobalVars.AppConnections.InThread = False
            GlobalVars.AppConnections.SearchInProgress = False
            GlobalVars.ViewSQLQuery = False
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Only WizardPage instances are scanned, and only the direct children of each page's
    ''' scrollable container are visited, so editors nested inside other panels are not read.
    ''' </summary>
    Private Sub UpdateParameterValues()
        For i = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(i) Is DevExpress.XtraWizard.WizardPage Then
                Dim page As DevExpress.XtraWizard.WizardPage

                page = WizardControl1.Pages(i)

                For Each ctrl As System.Windows.Forms.Control In DirectCast(GetScrollableControl(page), System.Windows.Forms.Control).Controls
                    ' MemoEdit and DateEdit derive from TextEdit, so both reach
                    ' SetTextEditParameterValue.
                    If TypeOf ctrl Is DevExpress.XtraEditors.TextEdit Or TypeOf ctrl Is DevExpress.XtraEditors.MemoEdit Then
                        Call SetTextEditParameterValue(ctrl)
                    End If
                    If TypeOf ctrl Is DevExpress.XtraEditors.GroupControl Then
                        Call SetGroupControlParameterValue(ctrl)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the values the same way Finish does, but it neither checks RequiredParameterMissing
    ''' nor closes the form or starts a search.
    ''' </summary>
    Private Sub PerformFinish()
        Try
            RequiredParameterMissing = False
            UpdateParameterValues()

            'Double check reserved word setting
            UpdateReservedWordValues()
            ClosedNoParameters = True

        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show("The parameter values could not be set. " & ex.Message, "Parameter Error")
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the flag is reset, every page is read, and reserved words are expanded
    ''' before the flag is tested, so a missing required value cancels Finish and keeps the wizard
    ''' open.
    ''' </summary>
    Private Sub WizardControl1_FinishClick(ByVal sender As Object, ByVal e As CancelEventArgs) Handles WizardControl1.FinishClick
        Try
            RequiredParameterMissing = False
            UpdateParameterValues()

            'Double check reserved word setting
            UpdateReservedWordValues()
            If RequiredParameterMissing = True Then
                e.Cancel = True
                DevExpress.XtraEditors.XtraMessageBox.Show("A required parameter does not have a value.  Please enter a value for all required parameters.", "Required Parameter Missing")
            Else
                ' The wizard is closed before the search starts; in API mode a wait form is shown
                ' while data is retrieved.
                Me.Close()
                If GlobalVars.RunningAPI = True Then
                    VDMMain.SplashScreenManager1.ShowWaitForm()
                    VDMMain.SplashScreenManager1.SetWaitFormCaption("Retrieving Data")
                    VDMMain.SplashScreenManager1.SetWaitFormDescription("")
                End If

                VDMMain.SearchVDMView()
            End If
        Catch ex As Exception
            e.Cancel = True
            DevExpress.XtraEditors.XtraMessageBox.Show("The search could not be started. " & ex.Message, "Parameter Error")
        End Try
    End Sub

    ''' <summary>
    ''' Finds the parameter whose name without "?" matches the group control, then turns the items
    ''' of its "SelectedList" child list box into an IN list.
    ''' </summary>
    Private Sub SetGroupControlParameterValue(ByVal Contrl As Control)

        For i = 0 To CurrentReport.Parameters.Count - 1
            Dim parameter As ViewParameter
            parameter = CurrentReport.Parameters.Item(i)
            If parameter.Name.Replace("?", "") = Contrl.Name Then
                Dim slst As DevExpress.XtraEditors.ListBoxControl

                slst = Contrl.Controls("SelectedList")
                Dim INstring As String = "("

                If parameter.Type = "IN No Parenthesis" Then
                    INstring = ""
                End If
                ' INTempList keeps the raw codes, without quoting or escaping, and is rebuilt on
                ' each pass.
                parameter.INTempList = New List(Of String)
                For x = 0 To slst.Items.Count - 1
                    Dim temp As String = ""
                    ' Keeps the code before the "  -  " separator, so "A  -  Alpha" contributes
                    ' "A".
                    temp = Split(slst.Items(x), "  -  ", , CompareMethod.Text)(0)
                    parameter.INTempList.Add(temp)
                    ' Doubles embedded identifiers so they survive quoting. For example, with
                    ' identifier ' and items A and B's, a String parameter gives ('A','B''s'), and
                    ' "IN No Parenthesis" gives 'A','B''s'.
                    If parameter.DataType = "String" Or parameter.DataType = "DateTime" Then temp = Replace(temp, parameter.ObjectIdentifier, parameter.ObjectIdentifier & parameter.ObjectIdentifier)
                    ' "None" and unknown data types are joined unquoted. The closing parenthesis
                    ' is added only after the last item, so the list is complete only once the
                    ' loop ends.
                    If parameter.Type = "IN No Parenthesis" Then
                        Select Case parameter.DataType
                            Case "None"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & temp
                                Else
                                    INstring = INstring & temp & ","
                                End If
                            Case "String"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier
                                Else
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier
                                Else
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ","
                                End If
                            Case Else
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & temp
                                Else
                                    INstring = INstring & temp & ","
                                End If
                        End Select
                    Else
                        Select Case parameter.DataType
                            Case "None"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & temp & ")"
                                Else
                                    INstring = INstring & temp & ","
                                End If
                            Case "String"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ")"
                                Else
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ","
                                End If
                            Case "DateTime"
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ")"
                                Else
                                    INstring = INstring & parameter.ObjectIdentifier & temp & parameter.ObjectIdentifier & ","
                                End If
                            Case Else
                                If x = slst.Items.Count - 1 Then
                                    INstring = INstring & temp & ")"
                                Else
                                    INstring = INstring & temp & ","
                                End If
                        End Select
                    End If
                Next





                ' An empty list leaves INstring at "(" or "", and the parameter then takes
                ' DefaultQueryValue.
                If INstring = "(" Or INstring = "" Then
                    parameter.Value = parameter.DefaultQueryValue
                Else
                    parameter.Value = INstring

                End If


                ' The required check returns at once, leaving the flag set and skipping any other
                ' parameters that share this name.
                If parameter.Type = "IN No Parenthesis" Then
                    If parameter.Required = True AndAlso (parameter.Value = "" Or parameter.Value = "") Then
                        RequiredParameterMissing = True
                        Exit Sub
                    End If
                Else
                    If parameter.Required = True AndAlso (parameter.Value = "(" Or parameter.Value = "") Then
                        RequiredParameterMissing = True
                        Exit Sub
                    End If
                End If
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' DateTimePickerType selects the format; "Date and Time" joins DateFormat and TimeFormat with
    ''' a space, and any other type uses the current culture's default.
    ''' </summary>
    Private Function SetStringFormat(ByVal parameter As ViewParameter, ByVal Value As Date) As String
        Select Case parameter.DateTimePickerType
            Case "Date"
                Return Value.ToString(parameter.DateFormat)
            Case "Date and Time"
                Return Value.ToString(parameter.DateFormat & " " & parameter.TimeFormat)
            Case "Time"
                Return Value.ToString(parameter.TimeFormat)
            Case Else
                Return Value.ToString
        End Select
    End Function

    ''' <summary>
    ''' Runs after the editors are read, so it sees the final values; an empty value is first
    ''' replaced by DefaultValue.
    ''' </summary>
    Private Sub UpdateReservedWordValues()
        For i = 0 To CurrentReport.Parameters.Count - 1
            Dim parameter As ViewParameter

            parameter = CurrentReport.Parameters.Item(i)
            Dim Reserved As New GlobalVars.NonRangedReservedWords
            Const RegexFlags As RegexOptions = RegexOptions.IgnoreCase
            If parameter.Value = "" AndAlso parameter.DefaultValue <> "" Then parameter.Value = parameter.DefaultValue
            For j = 0 To Reserved.ReservedWords.Count - 1
                ' The loop ends only when the pattern no longer matches parameter.Value, so it
                ' depends on NonRangeReservedWords rewriting the value through the parameter it
                ' receives; the returned string is discarded.
                While Regex.Match(parameter.Value, Reserved.ReservedWords(j), RegexFlags) IsNot Match.Empty
                    Dim Resident As Match = Regex.Match(parameter.Value, Reserved.ReservedWords(j), RegexFlags)
                    If Resident.Success Then ReservedWords.NonRangeReservedWords(Reserved.ReservedWords(j), Resident.Value, parameter, parameter.DefaultValue, False, Nothing).Replace("'", "")
                End While
            Next
        Next
    End Sub

    ''' <summary>
    ''' Finds the parameter whose name without "?" equals the control name, stores the formatted
    ''' text, then applies variable filters, defaults and the required check.
    ''' </summary>
    Private Sub SetTextEditParameterValue(ByVal contrl As System.Windows.Forms.Control)
        For i = 0 To CurrentReport.Parameters.Count - 1
            Dim parameter As ViewParameter
            parameter = CurrentReport.Parameters(i)

            If parameter.Name.Replace("?", "") = contrl.Name Then

                ' Empty text leaves Value as it was, so the default and required checks below see
                ' whatever the parameter already held.
                If contrl.Text <> "" Then
                    Select Case parameter.DataType
                        Case "None"
                            If TypeOf (contrl) Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = SetStringFormat(parameter, DirectCast(contrl, DevExpress.XtraEditors.DateEdit).EditValue)
                            Else
                                parameter.Value = contrl.Text
                            End If
                        ' String and DateTime values are wrapped in the identifier, and embedded
                        ' identifiers are doubled: with ', the text O'Neil becomes 'O''Neil'.
                        ' DateEdit values are formatted through SetStringFormat and are not
                        ' escaped.
                        Case "String"
                            If TypeOf (contrl) Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = parameter.ObjectIdentifier & SetStringFormat(parameter, DirectCast(contrl, DevExpress.XtraEditors.DateEdit).EditValue) & parameter.ObjectIdentifier
                            Else
                                parameter.Value = parameter.ObjectIdentifier & Replace(contrl.Text, parameter.ObjectIdentifier, parameter.ObjectIdentifier & parameter.ObjectIdentifier) & parameter.ObjectIdentifier
                            End If
                        Case "DateTime"
                            If TypeOf (contrl) Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = parameter.ObjectIdentifier & SetStringFormat(parameter, DirectCast(contrl, DevExpress.XtraEditors.DateEdit).EditValue) & parameter.ObjectIdentifier
                            Else
                                parameter.Value = parameter.ObjectIdentifier & Replace(contrl.Text, parameter.ObjectIdentifier, parameter.ObjectIdentifier & parameter.ObjectIdentifier) & parameter.ObjectIdentifier
                            End If
                        Case Else
                            If TypeOf (contrl) Is DevExpress.XtraEditors.DateEdit Then
                                parameter.Value = SetStringFormat(parameter, DirectCast(contrl, DevExpress.XtraEditors.DateEdit).EditValue)
                            Else
                                parameter.Value = contrl.Text
                            End If
                    End Select
                End If


                ' When the text names a variable filter, the quoted value is kept in
                ' PreviousVariableItem and replaced by the filter's statement.
                If parameter.VariableFilter Then
                    For c = 0 To CurrentReport.VariableFilters.Count - 1
                        If contrl.Text = CurrentReport.VariableFilters(c).Name Then
                            parameter.PreviousVariableItem = parameter.Value
                            parameter.Value = CurrentReport.VariableFilters(c).Statement
                            Exit For
                        End If
                    Next
                End If

                ' A pair of identifiers with nothing between them counts as empty, so '' falls
                ' back to DefaultQueryValue when one exists.
                If parameter.Value = "" Or parameter.Value = parameter.ObjectIdentifier & parameter.ObjectIdentifier Then
                    If parameter.DefaultQueryValue <> "" Then
                        parameter.Value = parameter.DefaultQueryValue
                    End If
                End If

                ' This uses the same emptiness test as above, so a required parameter passes
                ' whenever a default query value filled it in.
                If parameter.Required = True AndAlso (parameter.Value = "" Or parameter.Value = parameter.ObjectIdentifier & parameter.ObjectIdentifier) Then
                    RequiredParameterMissing = True
                    Exit Sub

                End If
                Exit For
            End If
        Next
    End Sub

End Class
