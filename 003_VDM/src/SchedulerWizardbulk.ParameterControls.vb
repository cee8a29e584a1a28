' Builds the parameter-entry controls of the bulk scheduler wizard and turns entered parameter
' values into SQL text. CreateParameter stacks a caption and a combo box per parameter on a wizard
' page, storing the running bottom edge in that page's WizardPageInfo so the next pair lands below
' it. UpdateParameterQuery walks the report's parameters, wraps values for LIKE-style operators
' through ReturnParameterWithOperator and StandardLike, strips quote or hash marks when a reserved
' word matches, then substitutes each parameter name in the query. The other handlers draw arrow
' glyphs on list buttons and move typed or stored values into a list box. Option Compare Text
' makes the =, <> and Select Case string tests here case-insensitive, while String.Replace stays
' case-sensitive.
Option Compare Text

Imports GlobalVars
Imports System.Drawing.Drawing2D
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraWizard

Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm
    ''' <summary>
    ''' Places a caption and a combo box for Parameter on ParameterPage and fills the combo with the
    ''' items from ReturnColumns. WizardPageInfo.ControlsAdded is read to position the pair and then
    ''' overwritten with the new combo's bottom edge, so pairs on one page stack in the order the
    ''' calls are made.
    ''' </summary>
    Private Sub CreateParameter(Parameter As ViewParameter, ByVal ParameterPage As WizardPage)
        Dim CheckEdit1 As DevExpress.XtraEditors.ComboBoxEdit = New DevExpress.XtraEditors.ComboBoxEdit()
        Dim LabelControl1 As New DevExpress.XtraEditors.LabelControl With {.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical}
        LabelControl1.Appearance.FontSizeDelta = GetFontSizeDelta(heightscale, True)
        LabelControl1.Appearance.Options.UseFont = True
        Dim WizardPageInfo As WizardPageInfo = GetWizardPageInfo(ParameterPage)
        Dim ScrollctrlParent As DevExpress.XtraEditors.XtraScrollableControl = GetScrollableControl(ParameterPage)
        ScrollctrlParent.Controls.Add(CheckEdit1)
        ScrollctrlParent.Controls.Add(LabelControl1)
        CheckEdit1.Name = Parameter.Name.Replace("?", "")
        ' Both controls take 75% of the client width, and the Double result is converted to
        ' Integer on assignment. For example, a client width of 400 gives 300, and the x offset
        ' 400/2 − 300/2 = 50 centres them. The label's x also uses the combo's width, which gives
        ' the same result because the two widths are equal.
        CheckEdit1.Width = ScrollctrlParent.ClientSize.Width - (ScrollctrlParent.ClientSize.Width * 0.25)
        LabelControl1.Width = ScrollctrlParent.ClientSize.Width - (ScrollctrlParent.ClientSize.Width * 0.25)
        ' ControlsAdded holds the previous combo's bottom edge. The label goes 10*heightscale
        ' below it and the combo 25*heightscale below it. For example, with heightscale 1 and an
        ' edge of 120, the label sits at 130 and the combo at 145.
        If WizardPageInfo.ControlsAdded > 0 Then
            CheckEdit1.Location = New Point((ScrollctrlParent.ClientSize.Width / 2) - (CheckEdit1.Width / 2), ((20 * heightscale) + WizardPageInfo.ControlsAdded) + (5 * heightscale))
            LabelControl1.Location = New Point((ScrollctrlParent.ClientSize.Width / 2) - (CheckEdit1.Width / 2), ((5 * heightscale) + WizardPageInfo.ControlsAdded) + (5 * heightscale))
        Else
            ' For the first pair on a page, the label sits at 5*heightscale and the combo at
            ' 20*heightscale from the top, and the combo is recorded in FirstControl.
            CheckEdit1.Location = New Point((ScrollctrlParent.ClientSize.Width / 2) - (CheckEdit1.Width / 2), (20 * heightscale) + WizardPageInfo.ControlsAdded)
            LabelControl1.Location = New Point((ScrollctrlParent.ClientSize.Width / 2) - (CheckEdit1.Width / 2), (5 * heightscale) + WizardPageInfo.ControlsAdded)
            FirstControl.Add(CheckEdit1)
        End If
        ' The shown value is chosen in this order. An empty Value with no variable filter falls
        ' back to DefaultValue. A variable-filter parameter shows PreviousVariableItem whatever
        ' its Value. Otherwise Value is shown. The And evaluates both operands.
        If Parameter.Value = "" And Parameter.VariableFilter = False Then
            CheckEdit1.EditValue = Parameter.DefaultValue
        ElseIf Parameter.VariableFilter Then
            CheckEdit1.EditValue = Parameter.PreviousVariableItem
        Else
            ' For String and DateTime, every occurrence of ObjectIdentifier is removed, so
            ' identifier "'" turns "'North'" into "North". "None" and Case Else show Value
            ' unchanged. DataType is matched without regard to case.
            Select Case Parameter.DataType
                Case "None"
                    CheckEdit1.EditValue = Parameter.Value
                Case "String"
                    If Parameter.ObjectIdentifier <> "" Then
                        CheckEdit1.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                    Else
                        CheckEdit1.EditValue = Parameter.Value
                    End If
                Case "DateTime"
                    If Parameter.ObjectIdentifier <> "" Then
                        CheckEdit1.EditValue = Parameter.Value.Replace(Parameter.ObjectIdentifier, "")
                    Else
                        CheckEdit1.EditValue = Parameter.Value
                    End If
                Case Else
                    CheckEdit1.EditValue = Parameter.Value
            End Select
        End If
        ' The caption prefers Description over the name with "?" removed, and it starts with "*"
        ' for required parameters. For example, a required "?Region" with no description shows
        ' "*Region".
        If Parameter.Description = "" Then
            If Parameter.Required Then
                LabelControl1.Text = "*" + Parameter.Name.Replace("?", "")
            Else
                LabelControl1.Text = Parameter.Name.Replace("?", "")
            End If
        Else
            If Parameter.Required Then
                LabelControl1.Text = "*" + Parameter.Description
            Else
                LabelControl1.Text = Parameter.Description
            End If
        End If
        ' Items are added after EditValue is set, so the shown value does not have to be one of
        ' the listed items.
        CheckEdit1.Properties.Items.AddRange(ReturnColumns())
        ' Only the combo's bottom edge is recorded, because the label sits above the combo.
        WizardPageInfo.ControlsAdded = CheckEdit1.Location.Y + CheckEdit1.Height
    End Sub
    ''' <summary>
    ''' Searches ParametersWithTypes in order and returns the POperator of the first entry whose
    ''' Name equals Name, ignoring case. It returns "" when none matches, which UpdateParameterQuery
    ''' reads as having no operator.
    ''' </summary>
    Private Function ReturnParameterType(Name As String) As String
        For i = 0 To ParametersWithTypes.Count - 1
            If Name = ParametersWithTypes(i).Name Then
                Return ParametersWithTypes(i).POperator
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Removes every % and ' from value, then quotes it with wildcards: Front gives 'x%', End gives
    ''' '%x' and Contains gives '%x%'. For example, "it's%" with Front becomes "'its%'". Because
    ''' both marks are stripped first, passing a result back in returns the same result. Any other
    ''' Location returns value untouched, marks included.
    ''' </summary>
    Private Function StandardLike(value As String, Location As String) As String
        Select Case Location
            Case "Front"
                value = value.Replace("%", "")
                Return "'" + value.Replace("'", "") + "%'"
            Case "End"
                value = value.Replace("%", "")
                Return "'%" + value.Replace("'", "") + "'"
            Case "Contains"
                value = value.Replace("%", "")
                Return "'%" + value.Replace("'", "") + "%'"
            Case Else
                Return value
        End Select
    End Function
    ''' <summary>
    ''' Maps an operator label to a StandardLike pattern. Each "Does not" label produces the same
    ''' pattern as its positive form, so nothing here adds a negation. Unknown labels, including "",
    ''' return Value unchanged.
    ''' </summary>
    Private Function ReturnParameterWithOperator(Value As String, Op As String) As String
        Select Case Op
            Case "Starts with"
                Return StandardLike(Value, "Front")
            Case "Ends with"
                Return StandardLike(Value, "End")
            Case "Contains"
                Return StandardLike(Value, "Contains")
            Case "Does not start with"
                Return StandardLike(Value, "Front")
            Case "Does not end with"
                Return StandardLike(Value, "End")
            Case "Does not contain"
                Return StandardLike(Value, "Contains")
            Case Else
                Return Value
        End Select
    End Function

    ''' <summary>
    ''' Declared without As, so the returned query is typed Object. Parameters are handled in
    ''' Report.Parameters order, and each Replace substitutes every occurrence, including text that
    ''' sits inside a longer name. Parameter.Value is reassigned along the way.
    ''' </summary>
    Private Function UpdateParameterQuery(ByVal Query As String)
        For i As Integer = 0 To Report.Parameters.Count - 1
            Dim Parameter As ViewParameter = Report.Parameters(i)
            Dim ParamOperator As String = ReturnParameterType(Parameter.Name)
            If ParamOperator <> "" Then
                ' For example, operator "Contains" and value "abc" give "'%abc%'". A later pass
                ' over "'%abc%'" gives "'%abc%'" again.
                Parameter.Value = ReturnParameterWithOperator(Parameter.Value, ParamOperator)
            End If
            ' Only the first reserved-word pattern that matches triggers stripping, and then the
            ' loop exits. When AppConnections.IsAccess is False, all single quotes are removed, so
            ' "'%abc%'" becomes "%abc%". When it is True, all # marks are removed instead.
            Dim RWords As New NonRangedReservedWords
            For k As Integer = 0 To RWords.ReservedWords.Count - 1
                Dim match As Match = Regex.Match(Parameter.Value, RWords.ReservedWords(k), RegexOptions.IgnoreCase)
                If match.Success Then
                    If Not AppConnections.IsAccess Then
                        Parameter.Value = Parameter.Value.Replace("'", "")
                    Else
                        Parameter.Value = Parameter.Value.Replace("#", "")
                    End If
                    Exit For
                End If
            Next
            ' When the value equals SuppressValue, ignoring case, the name is removed from the
            ' query. Otherwise the name is first replaced by SQLStatement, and then any remaining
            ' occurrence, including one that SQLStatement brought in, is replaced by the value.
            ' For example, name "?R", SQLStatement "AND R = ?R" and value "'W'" turn "WHERE 1=1
            ' ?R" into "WHERE 1=1 AND R = 'W'". Swapping the two Replace calls would leave the
            ' placeholder inside SQLStatement unfilled.
            If Parameter.AllowSuppressSQL Then
                If Parameter.Value = Parameter.SuppressValue Then
                    Query = Query.Replace(Parameter.Name, "")
                Else
                    Query = Query.Replace(Parameter.Name, Parameter.SQLStatement)
                    Query = Query.Replace(Parameter.Name, Parameter.Value)
                End If
            Else
                Query = Query.Replace(Parameter.Name, Parameter.Value)
            End If
        Next
        Return Query
    End Function
    Private Sub AddIndividualButtonPaint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        ' Draws a right-pointing arrow with a shaft. Two strokes run from the tip at (16,10) back
        ' to (10,5) and (10,15), and a shaft runs to (4,10). Coordinates are scaled by widthscale
        ' and heightscale, and the pen is 2*heightscale wide.
        Dim _Pen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        ' Draw line to screen.
        e.Graphics.DrawLine(_Pen, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 5 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(16 * widthscale, 10 * heightscale), New Point(10 * widthscale, 15 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(16 * widthscale, 10 * heightscale), New Point(4 * widthscale, 10 * heightscale))
        _Pen.Dispose()
    End Sub
    Private Sub AddIndividualItemKeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter in the value box does what AddIndividualItem does on a click. Asc of the typed
        ' character is compared with Keys.Enter, which is 13.
        If Asc(e.KeyChar) = Keys.Enter Then
            ' sender is late-bound. Both controls are looked up by name among the sender's
            ' parent's children, so they must share that parent, and a missing name yields
            ' Nothing.
            Dim cSelectedList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
            Dim cIndividualValue As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("IndividualValue")
            ' Empty text and values already in the list are skipped, and focus goes back to the
            ' text box either way. The duplicate test is the list collection's own Contains, not a
            ' VB string comparison, so Option Compare Text does not govern it.
            If cSelectedList.Items.Contains(cIndividualValue.Text) Or cIndividualValue.Text = "" Then
                cIndividualValue.Focus()
                Exit Sub
            End If
            cSelectedList.Items.Add(cIndividualValue.Text)
            ' Clears the box so the next value can be typed straight away.
            cIndividualValue.Text = ""
            cIndividualValue.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Button counterpart of AddIndividualItemKeyPress, with the same rules. For example, entering
    ''' "A" twice adds it once.
    ''' </summary>
    Private Sub AddIndividualItem(sender As System.Object, e As System.EventArgs)
        Dim cSelectedList As DevExpress.XtraEditors.ListBoxControl = sender.Parent.Controls("SelectedList")
        Dim cIndividualValue As DevExpress.XtraEditors.TextEdit = sender.Parent.Controls("IndividualValue")
        If cSelectedList.Items.Contains(cIndividualValue.Text) Or cIndividualValue.Text = "" Then
            cIndividualValue.Focus()
            Exit Sub
        End If
        cSelectedList.Items.Add(cIndividualValue.Text)
        cIndividualValue.Text = ""
        cIndividualValue.Focus()
    End Sub
    Private Sub AddButtonPaint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        ' Draws a single ">" chevron, with its point at (16,12) and its arms reaching back to x 6
        ' at y 4 and y 20.
        Dim _Pen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        ' Draw line to screen.
        e.Graphics.DrawLine(_Pen, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(16 * widthscale, 12 * heightscale), New Point(6 * widthscale, 20 * heightscale))
        _Pen.Dispose()
    End Sub
    Private Sub RemoveButtonPaint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        ' Mirror of AddButtonPaint: a "<" chevron with its point at (6,12).
        Dim _Pen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        ' Draw line to screen.
        e.Graphics.DrawLine(_Pen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(6 * widthscale, 12 * heightscale), New Point(16 * widthscale, 20 * heightscale))
        _Pen.Dispose()
    End Sub
    Private Sub AddAllButtonPaint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        ' Draws two ">" chevrons whose points sit at x 14 and x 20, six scaled units apart.
        Dim _Pen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        e.Graphics.DrawLine(_Pen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(14 * widthscale, 12 * heightscale), New Point(4 * widthscale, 20 * heightscale))
        ' Draw line to screen.

        e.Graphics.DrawLine(_Pen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(20 * widthscale, 12 * heightscale), New Point(10 * widthscale, 20 * heightscale))
        _Pen.Dispose()
    End Sub
    Private Sub RemoveAllButtonPaint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs)
        ' Draws two "<" chevrons whose points sit at x 10 and x 4.
        Dim _Pen As New Pen(Brushes.Black, 2 * heightscale)
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

        ' Draw line to screen.
        e.Graphics.DrawLine(_Pen, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(10 * widthscale, 12 * heightscale), New Point(20 * widthscale, 20 * heightscale))

        e.Graphics.DrawLine(_Pen, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 4 * heightscale))
        e.Graphics.DrawLine(_Pen, New Point(4 * widthscale, 12 * heightscale), New Point(14 * widthscale, 20 * heightscale))
        _Pen.Dispose()
    End Sub
    ''' <summary>
    ''' Fills cSelectedList from a stored list value. Parentheses and ObjectIdentifier are removed,
    ''' the rest is split on commas and empty pieces are skipped. For example, "('A','B')" with
    ''' identifier "'" yields "A" and "B". Spaces after commas are kept, so "A, B" yields " B",
    ''' which will not match a ValueList entry "B".
    ''' </summary>
    Private Sub AddCurrentValuesToSelectedList(cSelectedList As DevExpress.XtraEditors.ListBoxControl, ViewParam As ViewParameter, Value As String)
        Try
            Value = Value.Replace("(", "")
            Value = Value.Replace(")", "")
            If ViewParam.ObjectIdentifier <> "" Then
                Value = Value.Replace(ViewParam.ObjectIdentifier, "")
            End If
            Dim Listval() As String = Value.Split(",")

            For k As Integer = 0 To Listval.Count - 1
                If Listval(k) <> "" Then
                    Dim cVal As String = ReturnDescription(ViewParam, Listval(k))
                    If cVal = "" Then
                        cSelectedList.Items.Add(Listval(k))
                    Else
                        ' Shown as value, two spaces, a hyphen, two spaces and the description,
                        ' for example "A  -  Alpha".
                        cSelectedList.Items.Add(Listval(k) + "  -  " + cVal)
                    End If
                End If
            Next
        Catch ex As Exception
            ' The exception message is shown, and items added before the failure stay in the list.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Returns the Description of the first ValueList entry whose Value equals Value, ignoring
    ''' case. It returns "" when none matches, and an entry with an empty description looks the same
    ''' to the caller.
    ''' </summary>
    Private Function ReturnDescription(ViewParam As ViewParameter, Value As String) As String
        For k As Integer = 0 To ViewParam.ValueList.Count - 1
            If ViewParam.ValueList(k).Value = Value Then
                Return ViewParam.ValueList(k).Description
            End If
        Next
        Return ""
    End Function
End Class
