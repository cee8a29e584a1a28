' Builds parameter pages for a scheduling wizard at runtime, checks the welcome page before the
' user moves on, and on Finish copies the user's parameter values and export choices into ASJob.
' On Finish, SetViewParameters scans each WizardPage's parameter container and sends each editor
' either to SetParametersDate or to SetListParameter. Both methods match a control to a
' CurrentView parameter by comparing the control's name with the parameter name with "?" removed,
' then write that parameter's Value. RequireParameterChanged is the state they share: FinishClick
' clears it first, they set it when a required value is still blank, and FinishClick checks it
' last. Option Compare Text makes every "=" test and Select Case in this file case-insensitive, so
' "text" matches "Text".
Option Compare Text

Imports DevExpress.XtraEditors

Namespace VDM
Partial Public Class SchedulerWizard
    Inherits DevExpress.XtraEditors.XtraForm


    ''' <summary>
    ''' Holds one record per page built by CreatePages, and each record starts with ControlsAdded at
    ''' 0.
    ''' </summary>
    Private WizardPages As List(Of WizardPageInfo)
    ''' <summary>
    ''' Supplies the page count and the parameter and variable-filter lists that the collection
    ''' methods write into.
    ''' </summary>
    Private CurrentView As ViewInfo
    ''' <summary>
    ''' Set True when a required parameter is still blank after collection, and read by FinishClick
    ''' to cancel finishing.
    ''' </summary>
    Private RequireParameterChanged As Boolean
    Private CancelOperation As Boolean

    Friend WithEvents WelcomePage As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents TxtJobName As DevExpress.XtraEditors.TextEdit
    Friend WithEvents CmbConnection As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents ChkExportDetails As DevExpress.XtraEditors.CheckEdit


    ''' <summary>
    ''' Adds NumberOfParameterPages empty pages; when that count is zero the loop never runs and no
    ''' page is added. Page names start at "WizardPage10" for i = 1, which is 1 + 9.
    ''' </summary>
    Private Sub CreatePages()
        CancelOperation = True
        For i = 1 To CurrentView.NumberOfParameterPages
            Dim aPage As New DevExpress.XtraWizard.WizardPage
            aPage.Name = "WizardPage" & CStr(i + 9)
            ' Inserting at Count - 1 each time places every new page after the previous one and
            ' keeps whatever page was last at the end.
            WizardControl1.Pages.Insert(WizardControl1.Pages.Count - 1, aPage)
            aPage.Text = "Page " & i
            aPage.DescriptionText = "Use the lookups below to set values in the SQL statement where a parameter has been used."

            ' The skin is read again on every pass only to give the left panel the ribbon status
            ' bar background colour.
            Dim mySkin = DevExpress.Skins.RibbonSkins.GetSkin(DevExpress.LookAndFeel.UserLookAndFeel.Default)
            Dim ribbonStatusBarSkin As DevExpress.Skins.SkinElement = mySkin(DevExpress.Skins.RibbonSkins.SkinStatusBarBackground)

            'Add a colored panel on the left of the page
            Dim LeftPan As New DevExpress.XtraEditors.PanelControl
            LeftPan.Name = "LeftPan"
            ' With a ScaleFactor of 1.5 the panel is 70 * 1.5 = 105 pixels wide.
            LeftPan.Width = CInt(70 * ScaleFactor)
            With LeftPan
                aPage.Controls.Add(LeftPan)
                .Dock = DockStyle.Left
                .LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
                .LookAndFeel.UseDefaultLookAndFeel = False
                .LookAndFeel.UseWindowsXPTheme = False
                .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                .BackColor = ribbonStatusBarSkin.Color.BackColor
            End With

            'Add the controls
            Dim ScrollCtrl As New DevExpress.XtraEditors.XtraScrollableControl
            ' SetViewParameters only looks at the direct children of each page's parameter
            ' container, so editors must be added straight into this container.
            ScrollCtrl.Name = "paramScrollCtrl"
            ScrollCtrl.Dock = DockStyle.Fill
            ScrollCtrl.AutoScroll = True
            aPage.Controls.Add(ScrollCtrl)

            Dim aPageInfo As New WizardPageInfo
            aPageInfo.Page = aPage
            aPageInfo.ControlsAdded = 0
            WizardPages.Add(aPageInfo)
            ' Parameter pages cannot finish the wizard, so Finish is reached only from a page that
            ' allows it.
            aPage.AllowFinish = False
            aPage.AllowNext = True
            aPage.AllowBack = True
            aPage.AllowCancel = True
        Next
    End Sub

    ''' <summary>
    ''' Wraps ObjectName in single quotes when strDataType is one of the six listed kinds and the
    ''' parameter's DataType is neither Numeric nor MultipleDate. For example, "abc" with
    ''' strDataType "Date" and DataType "Text" returns "'abc'", and with DataType "Numeric" it
    ''' returns "abc". Any other strDataType returns the name unchanged. The function has no
    ''' declared type, so it returns Object.
    ''' </summary>
    Private Function CheckSingleQuotesForText(ByVal ObjectName As String, ByVal strDataType As String, ByVal ParameterInfo As ViewParameter)
        If strDataType = "Text" Or strDataType = "DateRange" Or strDataType = "Date" Or strDataType = "DateTime" Or strDataType = "Time" Or strDataType = "MultipleList" Then
            Select Case ParameterInfo.DataType
                Case "Text"
                    Return "'" & ObjectName & "'"
                Case "Numeric"
                    Return ObjectName
                Case "MultipleDate"
                    Return ObjectName
                Case Else
                    Return "'" & ObjectName & "'"
            End Select
        Else
            Return ObjectName
        End If
    End Function

    ''' <summary>
    ''' Validates only forward moves off the welcome page. Setting e.Cancel keeps the user on that
    ''' page, and each Exit Sub stops after the first message so only one problem is reported at a
    ''' time.
    ''' </summary>
    Private Sub WizardControl1_SelectedPageChanging(sender As Object, e As DevExpress.XtraWizard.WizardPageChangingEventArgs) Handles WizardControl1.SelectedPageChanging
        If e.Direction = DevExpress.XtraWizard.Direction.Forward Then
            If e.PrevPage Is WelcomePage Then
                If TxtJobName.Text = "" Then
                    e.Cancel = True
                    XtraMessageBox.Show("Please enter a valid job name to continue")
                    Exit Sub
                End If
                ' An empty or unset connection does not stop the wizard. The message only
                ' informs that the default connection will be used.
                If CmbConnection.EditValue = "" Then
                    Dim aResult = XtraMessageBox.Show("The default connection will be used when running the schedule. If you need to specify a different connection, please exit this screen and change the default connection from within the View Designer.")
                End If
                ' Forward navigation needs at least one of these seven export options to be
                ' checked.
                If ChkExportDetails.Checked = False AndAlso
                   ChkExportSummary.Checked = False AndAlso
                   ChkExportChart.Checked = False AndAlso
                   ChkExportPivot.Checked = False AndAlso
                   ChkExportFinishedReport.Checked = False AndAlso
                   ChkInsights.Checked = False AndAlso
                   ChkExportDataStorage.Checked = False Then
                    e.Cancel = True
                    Dim aResult = XtraMessageBox.Show("Please check a control so that the results of the schedule can be exported.")
                    Exit Sub
                End If

            End If
        End If
    End Sub

#Region "Change SQL Statement"


    ''' <summary>
    ''' Reloads ASJob's view and runs a ParameterWizard on it. If the wizard reports that it closed
    ''' because there were no parameters, it is disposed without being shown; otherwise it is shown
    ''' modally and then disposed.
    ''' </summary>
    Private Sub BtnChange_Click(sender As Object, e As EventArgs)
        Dim newView As ViewInfo


        newView = DbFunctions.LoadSingleViewEx(ASJob.View, False, True, Nothing)

        Dim newparamWizard As New ParameterWizard
        newparamWizard.CurrentReport = newView
        newparamWizard.InitializeWizard()
        If newparamWizard.ClosedNoParameters = True Then
            newparamWizard.Dispose()
            Exit Sub
        End If
        newparamWizard.ShowDialog()
        newparamWizard.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a comma-separated value from the list box inside a group control whose name matches a
    ''' parameter. When the parameter's Type is "Text", the items are joined bare, and Numeric or
    ''' MultipleDate items are each wrapped in ObjectIdentifier. With identifier Q and items "A - x"
    ''' and "B - y", Numeric gives "QAQ,QBQ". For any other Type, the whole list goes inside one
    ''' pair of single quotes: DataType "Text" gives "'A,B'". Only the first matching parameter is
    ''' updated.
    ''' </summary>
    Private Sub SetListParameter(Ctrl As Control)
        For i = 0 To CurrentView.Parameters.Count - 1
            Dim aViewParameter As ViewParameter
            aViewParameter = CurrentView.Parameters(i)
            If aViewParameter.Name.Replace("?", "") = Ctrl.Name Then
                Dim ListBox As DevExpress.XtraEditors.ListBoxControl
                ListBox = Ctrl.Controls("ListBox")
                ' "Empty" stays the value for a non-Text Type only when the list has no items; in
                ' that case the code at the end falls back to the default.
                Dim aVal As String = "Empty"
                If aViewParameter.Type = "Text" Then aVal = ""
                For j = 0 To ListBox.Items.Count - 1
                    Dim aString As String = ""
                    ' Limit -1 keeps all parts, and Keys(0) is the text before the first " - ". An
                    ' item without that separator is used whole.
                    Dim Keys() = Split(ListBox.Items(j), " - ", -1, CompareMethod.Text)
                    aString = Keys(0)
                    ' Doubles each ObjectIdentifier inside the key before it is wrapped, so with
                    ' identifier Q the key "aQb" becomes "aQQb". This happens for both Type
                    ' branches.
                    If aViewParameter.DataType = "Numeric" Or aViewParameter.DataType = "MultipleDate" Then aString = Replace(aString, aViewParameter.ObjectIdentifier, aViewParameter.ObjectIdentifier & aViewParameter.ObjectIdentifier)


                    If aViewParameter.Type = "Text" Then
                        Select Case aViewParameter.DataType
                            Case "Text"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aString
                                Else
                                    aVal = aVal & aString & ","
                                End If
                            Case "Numeric"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier
                                Else
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & ","
                                End If
                            Case "MultipleDate"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier
                                Else
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & ","
                                End If
                            Case Else
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aString
                                Else
                                    aVal = aVal & aString & ","
                                End If
                        End Select
                    Else
                        ' On the first item, the "Empty" marker is replaced by the opening quote
                        ' that the last item closes.
                        If j = 0 Then aVal = "'"
                        Select Case aViewParameter.DataType
                            Case "Text"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aString & "'"
                                Else
                                    aVal = aVal & aString & ","
                                End If
                            Case "Numeric"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & "'"
                                Else
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & ","
                                End If
                            Case "MultipleDate"
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & "'"
                                Else
                                    aVal = aVal & aViewParameter.ObjectIdentifier & aString & aViewParameter.ObjectIdentifier & ","
                                End If
                            Case Else
                                If j = ListBox.Items.Count - 1 Then
                                    aVal = aVal & aString & "'"
                                Else
                                    aVal = aVal & aString & ","
                                End If
                        End Select
                    End If
                Next
                ' An empty list gives "" for Type "Text" and "Empty" otherwise, and both fall back
                ' to DefaultQueryValue.
                If aVal = "Empty" Or aVal = "" Then
                    aViewParameter.Value = aViewParameter.DefaultQueryValue
                Else
                    aViewParameter.Value = aVal
                End If
                ' The test runs after that fallback, so a non-blank default meets the requirement.
                If aViewParameter.Required = True Then
                    ' Required parameters are flagged when the value is blank or still the "Empty"
                    ' marker.
                    If aViewParameter.Value = "Empty" Or aViewParameter.Value = "" Then
                        RequireParameterChanged = True
                    End If
                End If
                Exit For
            End If
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Clears the flag before collecting, so only blanks found in this pass can cancel. ASJob's
    ''' parameters and export settings are written before the required check, so they are already
    ''' updated even when finishing is cancelled.
    ''' </summary>
    Private Sub WizardControl1_FinishClick(sender As Object, e As ComponentModel.CancelEventArgs) Handles WizardControl1.FinishClick
        RequireParameterChanged = False
        SetViewParameters()

        ASJob.Parameters = CurrentView.Parameters

        ' Order is rebuilt from scratch in the list's current order. Only Details, Summary, Pivot
        ' and Chart also set a flag, and an indeterminate item counts as unchecked.
        ASJob.CombinedExport.Order = New List(Of String)
        For J = 0 To LstControls.Items.Count - 1
            ASJob.CombinedExport.Order.Add(LstControls.Items.Item(J).Value.ToString)
            Select Case LstControls.Items.Item(J).Value.ToString
                Case "Details"
                    If LstControls.Items.Item(J).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Details = True
                    Else
                        ASJob.CombinedExport.Details = False
                    End If
                Case "Summary"
                    If LstControls.Items.Item(J).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Summary = True
                    Else
                        ASJob.CombinedExport.Summary = False
                    End If
                Case "Pivot"
                    If LstControls.Items.Item(J).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Pivot = True
                    Else
                        ASJob.CombinedExport.Pivot = False
                    End If
                Case "Chart"
                    If LstControls.Items.Item(J).CheckState = CheckState.Checked Then
                        ASJob.CombinedExport.Chart = True
                    Else
                        ASJob.CombinedExport.Chart = False
                    End If
            End Select
        Next

        If RequireParameterChanged = True Then
            e.Cancel = True
            XtraMessageBox.Show("Please specify a value for all of the required parameters.", "Enter Parameters")
            Exit Sub
        End If

    End Sub

#Region "Get Parameters from SQL"

    ''' <summary>
    ''' Formats by DateTimePickerType. DateFormat "yyyy-MM-dd" with TimeFormat "HH:mm" gives the
    ''' DateTime pattern "yyyy-MM-dd HH:mm". Any other type uses the default ToString of the current
    ''' culture.
    ''' </summary>
    Private Function ConvertForStringConversion(aViewParameter As ViewParameter, dte As Date) As String
        Select Case aViewParameter.DateTimePickerType
            Case "Date"
                Return dte.ToString(aViewParameter.DateFormat)
            Case "DateTime"
                Return dte.ToString(aViewParameter.DateFormat & " " & aViewParameter.TimeFormat)
            Case "Time"
                Return dte.ToString(aViewParameter.TimeFormat)
            Case Else
                Return dte.ToString
        End Select

    End Function

    ''' <summary>
    ''' Tries each ReservedWords entry as a case-insensitive regular expression, and the first match
    ''' wins. The matched word is resolved through SetVariableDate, and single and double quotes are
    ''' removed from the result. Input that matches nothing is returned unchanged.
    ''' </summary>
    Private Function SetVarDates(strdte As String)
        Dim strings As New VariableDate


        For i = 0 To strings.ReservedWords.Count - 1
            Dim word = System.Text.RegularExpressions.Regex.Match(strdte, strings.ReservedWords(i), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If word.Success Then

                Return SetVariableDate(strings.ReservedWords(i), word.Value, New ViewParameter, strdte, False).Replace("'", "").Replace("""", "")
            End If
        Next
        Return strdte

    End Function

    ''' <summary>
    ''' Sets a parameter's value from a text-style editor whose name matches the parameter. A
    ''' DateEdit holding a value is formatted by ConvertForStringConversion; any other editor gives
    ''' its Text. Numeric and MultipleDate values are wrapped in ObjectIdentifier, but only the Text
    ''' path doubles any identifier inside the value. With identifier Q and text "5" the value is
    ''' "Q5Q".
    ''' </summary>
    Private Sub SetParametersDate(aDateEdit As Control)
        For i = 0 To CurrentView.Parameters.Count - 1
            Dim aViewParameter As ViewParameter
            aViewParameter = CurrentView.Parameters(i)
            Try

                'Figure out the tag of the control - get the parameter
                'because of the issue with the control being renamed somehow, loop through the parameters and the 
                ' controls until we get a match
                If aViewParameter.Name.Replace("?", "") = aDateEdit.Name Then
                    Select Case aViewParameter.DataType
                        Case "Text"
                            ' SetVarDates returns a string that is converted to Date on the way
                            ' into ConvertForStringConversion. If that conversion throws, the
                            ' Catch below skips this parameter, which keeps its previous value and
                            ' is not checked for Required.
                            aViewParameter.Value = If(TypeOf aDateEdit Is DevExpress.XtraEditors.DateEdit AndAlso DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue IsNot Nothing, ConvertForStringConversion(aViewParameter, SetVarDates(DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue)), aDateEdit.Text)
                        Case "Numeric"
                            aViewParameter.Value = aViewParameter.ObjectIdentifier & If(TypeOf aDateEdit Is DevExpress.XtraEditors.DateEdit AndAlso DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue IsNot Nothing, ConvertForStringConversion(aViewParameter, SetVarDates(DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue)), Replace(aDateEdit.Text, aViewParameter.ObjectIdentifier, aViewParameter.ObjectIdentifier & aViewParameter.ObjectIdentifier)) & aViewParameter.ObjectIdentifier
                        Case "MultipleDate"
                            aViewParameter.Value = aViewParameter.ObjectIdentifier & If(TypeOf aDateEdit Is DevExpress.XtraEditors.DateEdit AndAlso DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue IsNot Nothing, ConvertForStringConversion(aViewParameter, SetVarDates(DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue)), Replace(aDateEdit.Text, aViewParameter.ObjectIdentifier, aViewParameter.ObjectIdentifier & aViewParameter.ObjectIdentifier)) & aViewParameter.ObjectIdentifier
                        Case Else
                            aViewParameter.Value = If(TypeOf aDateEdit Is DevExpress.XtraEditors.DateEdit AndAlso DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue IsNot Nothing, ConvertForStringConversion(aViewParameter, SetVarDates(DirectCast(aDateEdit, DevExpress.XtraEditors.DateEdit).EditValue)), aDateEdit.Text)
                    End Select
                    ' When the editor's text names a variable filter, the value just built is
                    ' saved in PreviousVariableItem and replaced by that filter's Statement.
                    If aViewParameter.VariableFilter = True Then
                        Dim i1 As Integer
                        For i1 = 0 To CurrentView.VariableFilters.Count - 1
                            If aDateEdit.Text = CurrentView.VariableFilters(i1).Name Then
                                aViewParameter.PreviousVariableItem = aViewParameter.Value
                                aViewParameter.Value = CurrentView.VariableFilters(i1).Statement
                                Exit For
                            End If
                        Next
                    End If
                    'Re set the default value if the parameter is blank
                    If aViewParameter.Value = "" Or aViewParameter.Value = aViewParameter.ObjectIdentifier & aViewParameter.ObjectIdentifier Then
                        If aViewParameter.DefaultQueryValue <> "" Then aViewParameter.Value = aViewParameter.DefaultQueryValue
                    End If

                    ' A blank value with no non-blank default flags the parameter as missing.
                    If aViewParameter.Required = True Then
                        If aViewParameter.Value = "" Or aViewParameter.Value = aViewParameter.ObjectIdentifier & aViewParameter.ObjectIdentifier Then
                            RequireParameterChanged = True
                        End If
                    End If
                    Exit For
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Only pages of type WizardPage are scanned. The two type tests are independent, so a control
    ''' that is not a TextEdit, MemoEdit or GroupControl is ignored.
    ''' </summary>
    Private Sub SetViewParameters()
        Dim aPage As DevExpress.XtraWizard.WizardPage
        For i = 0 To WizardControl1.Pages.Count - 1
            If TypeOf WizardControl1.Pages(i) Is DevExpress.XtraWizard.WizardPage Then
                aPage = DirectCast(WizardControl1.Pages(i), DevExpress.XtraWizard.WizardPage)
                For Each myCTRL As Control In GetParameterScrollControl(aPage).Controls
                    If TypeOf myCTRL Is DevExpress.XtraEditors.TextEdit Or TypeOf myCTRL Is DevExpress.XtraEditors.MemoEdit Then
                        SetParametersDate(myCTRL)
                    End If
                    If TypeOf myCTRL Is DevExpress.XtraEditors.GroupControl Then
                        SetListParameter(myCTRL)
                    End If
                Next
            End If
        Next
    End Sub

#End Region

End Class
End Namespace
