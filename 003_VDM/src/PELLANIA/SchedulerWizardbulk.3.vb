' Builds the controls of a bulk scheduling wizard and turns its parameter entries into statement
' text. getwizardpage finds a page by a numbered name, and addControl stacks a label and an
' operator combo box for each view parameter down that page's scrollable area.
' ReplaceOperatorStatement walks view.Parameters, looks up each parameter's operator with
' addoperator, wraps the value through addoperatortoValue and shortenMe, strips a quoting string
' on a reserved-word match, then substitutes the value for the parameter name. The listbox
' handlers move typed text into a list on Enter or on focus loss. Option Compare Text makes every
' = and Select Case string test here case-insensitive, while String.Replace stays case-sensitive.
Option Compare Text

Imports System.Text.RegularExpressions
Imports PELLANIA.SchedulerWizardbulk
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraEditors

Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region " Controls "
    Friend WithEvents WizardControl1 As DevExpress.XtraWizard.WizardControl

#End Region
#Region " Variables "

    ''' <summary>
    ''' Supplies the parameters that ReplaceOperatorStatement iterates, so it must be assigned
    ''' before that method runs.
    ''' </summary>
    Dim view As ViewInfo
    ''' <summary>
    ''' Must be created before addControl runs for a page with no controls yet, since that branch
    ''' calls Add on it.
    ''' </summary>
    Dim AddedControls As Generic.List(Of Control)
#End Region
#Region " Functions "
    ''' <summary>
    ''' Compares each page name with a fixed prefix followed by pageid as text, so pageid 3 matches
    ''' the prefix plus "3", ignoring case.
    ''' </summary>
    Private Function getwizardpage(ByVal pageid As Integer) As DevExpress.XtraWizard.WizardPage
        For i As Integer = 0 To Me.WizardControl1.Pages.Count - 1
            If TypeOf (WizardControl1.Pages.Item(i)) Is DevExpress.XtraWizard.WizardPage Then
                Dim page As DevExpress.XtraWizard.WizardPage
                page = DirectCast(WizardControl1.Pages.Item(i), DevExpress.XtraWizard.WizardPage)
                If page.Name = Localize.DecryptString("mSQrY7+peCGsw993gUlql1dQpsFie+9yc97JD3HmH/Q=") & pageid Then

                    Return page
                End If
            End If
        Next
        ' When no page matches, a new page that is not part of the wizard is returned instead of
        ' Nothing.
        Return New DevExpress.XtraWizard.WizardPage
    End Function
    ''' <summary>
    ''' Adds a label above a combo box, both 75% of the wizard width and centred. A width of 800
    ''' gives 600 wide at x = 400 - 300 = 100.
    ''' </summary>
    Private Sub addControl(ByVal p As ViewParameter, ByVal wizardpage As DevExpress.XtraWizard.WizardPage)

        Dim ComboBoxEdit1 As New ComboBoxEdit
        Dim lbl As New LabelControl
        Dim wp As WizardPageInfo = getscrollablecontrolinfo(wizardpage)
        Dim ctrlSc As DevExpress.XtraEditors.XtraScrollableControl = getcontrolsXtraScrollableControl(wizardpage)

        ctrlSc.Controls.Add(ComboBoxEdit1)

        ctrlSc.Controls.Add(lbl)
        ComboBoxEdit1.Name = p.Name.Replace(Localize.DecryptString("MKl6pCRM76Y="), "")
        ComboBoxEdit1.Width = CInt(Me.WizardControl1.Width - (Me.WizardControl1.Width * 0.25))
        lbl.Width = CInt(Me.WizardControl1.Width - (Me.WizardControl1.Width * 0.25))

        ' ControlsAdded holds the bottom edge of the last combo box on the page, so later pairs
        ' stack below it with an extra 5 * sqlControlPositionDiv gap.
        If wp.ControlsAdded > 0 Then
            ComboBoxEdit1.Location = New Point(CInt(Me.WizardControl1.Width / 2 - ComboBoxEdit1.Width / 2), 20 * Form1.sqlControlPositionDiv + wp.ControlsAdded + 5 * Form1.sqlControlPositionDiv)
            lbl.Location = New Point(CInt(Me.WizardControl1.Width / 2 - ComboBoxEdit1.Width / 2), 5 * Form1.sqlControlPositionDiv + wp.ControlsAdded + 5 * Form1.sqlControlPositionDiv)
        Else
            ' With sqlControlPositionDiv 1, the first label sits at y 5 and its combo at y 20. If
            ' the combo is 20 high, ControlsAdded becomes 40 and the next pair lands at 50 and 65.
            ComboBoxEdit1.Location = New Point(CInt(Me.WizardControl1.Width / 2 - ComboBoxEdit1.Width / 2), 20 * Form1.sqlControlPositionDiv + wp.ControlsAdded)
            lbl.Location = New Point(CInt(Me.WizardControl1.Width / 2 - ComboBoxEdit1.Width / 2), 5 * Form1.sqlControlPositionDiv + wp.ControlsAdded)
            Me.AddedControls.Add(ComboBoxEdit1)

        End If

        ' An empty value on a non-filter parameter falls back to its default. Filter parameters
        ' take the previous variable item, and all others use the current value.
        If p.Value = "" And p.VariableFilter = False Then

            ComboBoxEdit1.EditValue = p.DefaultValue
        Else
            If p.VariableFilter = True Then
                ComboBoxEdit1.EditValue = p.PreviousVariableItem
            Else
                ' For two of the data types the object identifier is removed from the value before
                ' display. Any other type shows the value unchanged.
                Select Case p.DataType
                    Case Localize.DecryptString("N1eyw6sscS28ZDrEmBv28A==")
                        ComboBoxEdit1.EditValue = p.Value
                    Case Localize.DecryptString("jgpw3b8/S1IxnjGBuF6oPg==")
                        If Not p.ObjectIdentifier = "" Then
                            ComboBoxEdit1.EditValue = p.Value.Replace(p.ObjectIdentifier, "")
                        Else
                            ComboBoxEdit1.EditValue = p.Value
                        End If
                    Case Localize.DecryptString("LgIDPb8rKxH5IYnsc0tstw==")
                        If Not p.ObjectIdentifier = "" Then
                            ComboBoxEdit1.EditValue = p.Value.Replace(p.ObjectIdentifier, "")
                        Else
                            ComboBoxEdit1.EditValue = p.Value
                        End If
                    Case Else
                        ComboBoxEdit1.EditValue = p.Value
                End Select
            End If

        End If

        ' The label prefers the description and falls back to the cleaned parameter name. Required
        ' parameters get a fixed marker in front.
        If p.Description = "" Then
            If p.Required = True Then
                lbl.Text = Localize.DecryptString("SIfLyp8NGrIE1blL+3yeeQ==") & p.Name.Replace(Localize.DecryptString("MKl6pCRM76Y="), "")
            Else
                lbl.Text = p.Name.Replace(Localize.DecryptString("MKl6pCRM76Y="), "")
            End If
        Else
            If p.Required = True Then
                lbl.Text = Localize.DecryptString("SIfLyp8NGrIE1blL+3yeeQ==") & p.Description
            Else
                lbl.Text = p.Description
            End If
        End If
        ComboBoxEdit1.Properties.Items.AddRange(getsqloperators)
        ' Recording the combo's bottom edge here is what lets the next call on this page place its
        ' pair lower.
        wp.ControlsAdded = ComboBoxEdit1.Location.Y + ComboBoxEdit1.Height
    End Sub

    ''' <summary>
    ''' Returns the operator of the first Sqloperator entry whose name equals the parameter name.
    ''' The empty string means none, and ReplaceOperatorStatement then leaves the value alone.
    ''' </summary>
    Private Function addoperator(ByVal paramname As String) As String
        For i As Integer = 0 To Form1.Sqloperator.Count - 1
            If paramname = Form1.Sqloperator(i).Name Then
                Return Form1.Sqloperator(i).POperator
            End If

        Next
        Return ""
    End Function

    ''' <summary>
    ''' Each of the three forms removes one string from the value, strips any existing copies of the
    ''' wrapping string, then wraps the value. Removing those copies first keeps a value from being
    ''' wrapped twice.
    ''' </summary>
    Private Function shortenMe(ByVal value As String, ByVal psqloperator As String) As String
        Select Case psqloperator
            Case Localize.DecryptString("qch5fmqjnkk+1b0Ae8EE+nKZLjqarIOP94FWzCMaxQo=")
                value = value.Replace(Localize.DecryptString("7feDqQLNYko="), "")
                Return Localize.DecryptString("VU0GYuFW/Wg=") & value.Replace(Localize.DecryptString("VU0GYuFW/Wg="), "") & Localize.DecryptString("7SW6z2/YrFM=")
            Case Localize.DecryptString("lyZoiKZeEKBCvTqb8iXyAg==")
                value = value.Replace(Localize.DecryptString("7feDqQLNYko="), "")
                Return Localize.DecryptString("wqpXz86QYj4=") & value.Replace(Localize.DecryptString("VU0GYuFW/Wg="), "") & Localize.DecryptString("VU0GYuFW/Wg=")
            Case Localize.DecryptString("niKUGtH9af2lWDMOK2G+/Q==")
                value = value.Replace(Localize.DecryptString("7feDqQLNYko="), "")
                Return Localize.DecryptString("wqpXz86QYj4=") & value.Replace(Localize.DecryptString("VU0GYuFW/Wg="), "") & Localize.DecryptString("7SW6z2/YrFM=")
            Case Else
                Return value
        End Select

    End Function

    ''' <summary>
    ''' Six operator strings map onto the three shortenMe forms in pairs, so two operators share
    ''' each wrapping. An unknown operator returns the value as given.
    ''' </summary>
    Private Function addoperatortoValue(ByVal value As String, ByVal psqloperator As String) As String
        Select Case psqloperator
            Case Localize.DecryptString("cpXq3Ss/KjAW+kIsaFjA7g==")
                Return shortenMe(value, Localize.DecryptString("qch5fmqjnkk+1b0Ae8EE+nKZLjqarIOP94FWzCMaxQo="))
            Case Localize.DecryptString("j/9bfsSz4g11fnUEQmoP5Q==")

                Return shortenMe(value, Localize.DecryptString("lyZoiKZeEKBCvTqb8iXyAg=="))
            Case Localize.DecryptString("niKUGtH9af2lWDMOK2G+/Q==")
                Return shortenMe(value, Localize.DecryptString("niKUGtH9af2lWDMOK2G+/Q=="))
            Case Localize.DecryptString("QeFvG/ps8cW++A/Iv1ur9t+UTlrVUc0tF8gHjaWRl4Q=")
                Return shortenMe(value, Localize.DecryptString("qch5fmqjnkk+1b0Ae8EE+nKZLjqarIOP94FWzCMaxQo="))
            Case Localize.DecryptString("PP6Y7zw8cebx0rYlphdb8Q==")
                Return shortenMe(value, Localize.DecryptString("lyZoiKZeEKBCvTqb8iXyAg=="))
            Case Localize.DecryptString("EWcQKK2lu8nA7dQNUo+Bvg==")
                Return shortenMe(value, Localize.DecryptString("niKUGtH9af2lWDMOK2G+/Q=="))
            Case Else
                Return value
        End Select

    End Function
    Private Function ReplaceOperatorStatement(ByVal value As String) As Object

        For i As Integer = 0 To view.Parameters.Count - 1 Step 1

            Dim param As New ViewParameter
            param = view.Parameters(i)
            Dim sqloperator As String

            ' Operator wrapping happens before the reserved-word check below, so that check works
            ' on the wrapped value.
            sqloperator = addoperator(param.Name)
            If Not sqloperator = "" Then
                param.Value = addoperatortoValue(param.Value, sqloperator)
            End If
            Dim rv As New Form1.ReservedWords
            For j As Integer = 0 To rv.ReservedWords.Count - 1 Step 1
                Dim r As Match
                ' Each reserved word is used as a case-insensitive regex pattern. On the first
                ' match a quoting string is removed, with a different string for Access providers,
                ' and the loop stops.
                r = Regex.Match(param.Value, rv.ReservedWords.Item(j).ToString, RegexOptions.IgnoreCase)
                If r.Success Then
                    If Not Form1.SQLProvider.IsAccess Then
                        ' This is the same string shortenMe wraps with, so a wrapped value that
                        ' matches a reserved word loses it again.
                        param.Value = param.Value.Replace(Localize.DecryptString("VU0GYuFW/Wg="), "")
                    Else
                        param.Value = param.Value.Replace(Localize.DecryptString("uirLli3U7H8="), "")
                    End If

                    Exit For
                End If
            Next
            Dim poperator As Integer = 0

            If param.AllowSuppressSQL = True Then
                ' If a suppressible parameter still holds its suppress value, the placeholder is
                ' removed from the statement entirely.
                If param.Value = param.SuppressValue Then

                    value = value.Replace(param.Name, "")
                Else
                    ' The name is first replaced by the parameter's SQL fragment. The next Replace
                    ' then fills any occurrence of the name that the fragment itself carries.
                    value = value.Replace(param.Name, param.SQLStatement)
                    value = value.Replace(param.Name, param.Value)
                End If
            Else
                value = value.Replace(param.Name, param.Value)
            End If
        Next

        ' Returned as Object, though the value is always the substituted string.
        Return value
    End Function

    ''' <summary>
    ''' Draws three strokes from the shared point (16, 10), scaled by the position divisors, to (10,
    ''' 5), (10, 15) and (4, 10). Together they form an arrow head on a shaft.
    ''' </summary>
    Private Sub listBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim pen As New Pen(System.Drawing.Brushes.Black, 2 * Form1.sqlControlPositionDiv)

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(pen, New Point(16 * Form1.sqlControlPositionDivX, 10 * Form1.sqlControlPositionDiv), New Point(10 * Form1.sqlControlPositionDivX, 5 * Form1.sqlControlPositionDiv))
        e.Graphics.DrawLine(pen, New Point(16 * Form1.sqlControlPositionDivX, 10 * Form1.sqlControlPositionDiv), New Point(10 * Form1.sqlControlPositionDivX, 15 * Form1.sqlControlPositionDiv))
        e.Graphics.DrawLine(pen, New Point(16 * Form1.sqlControlPositionDivX, 10 * Form1.sqlControlPositionDiv), New Point(4 * Form1.sqlControlPositionDivX, 10 * Form1.sqlControlPositionDiv))
        ' Disposing the pen releases its GDI handle on each paint.
        pen.Dispose()


    End Sub
    ''' <summary>
    ''' Key code 13 is Enter. sender is accessed late-bound and must be a container holding the
    ''' named list box and text box.
    ''' </summary>
    Private Sub listBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If Asc(e.KeyChar) = 13 Then
            Dim listBox1 As DevExpress.XtraEditors.ListBoxControl = CType(sender.Controls.Item(Localize.DecryptString("uSFAelIg6JkN3ivo0B8gDw==")), ListBoxControl)
            Dim textEdit As DevExpress.XtraEditors.TextEdit = CType(sender.Controls.Item(Localize.DecryptString("u1/Ah/H00oBWoxDn/0ripA==")), TextEdit)


            ' Blank text and entries already in the list are not added, but focus still returns to
            ' the text box.
            If listBox1.Items.Contains(textEdit.Text) Or textEdit.Text = "" Then
                Dim x As Boolean = textEdit.Focus()
                Exit Sub
            End If
            Dim myObjectIndex = listBox1.Items.Add(textEdit.Text)
            ' The text box is cleared after a successful add so the next entry can be typed
            ' straight away.
            textEdit.Text = ""
            Dim y As Boolean = textEdit.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Repeats the Enter logic, so typed text is also committed when focus leaves. Duplicate and
    ''' blank entries are skipped the same way.
    ''' </summary>
    Private Sub listBox1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim listBox1 As DevExpress.XtraEditors.ListBoxControl = CType(sender.Controls.Item(Localize.DecryptString("uSFAelIg6JkN3ivo0B8gDw==")), ListBoxControl)
        Dim textEdit As DevExpress.XtraEditors.TextEdit = CType(sender.Controls.Item(Localize.DecryptString("u1/Ah/H00oBWoxDn/0ripA==")), TextEdit)

        If listBox1.Items.Contains(textEdit.Text) Or textEdit.Text = "" Then
            Dim x As Boolean = textEdit.Focus()
            Exit Sub
        End If
        Dim myObjectIndex = listBox1.Items.Add(textEdit.Text)
        textEdit.Text = ""
        Dim y As Boolean = textEdit.Focus()

    End Sub
#End Region

End Class
End Namespace
