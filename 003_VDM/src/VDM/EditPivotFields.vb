' Lets the user pick a field of the pivot grid held by VDMMain.pvtDetails and edit it in place:
' its caption, group interval, summary display type, value format, cell alignment and, for some
' fields, its unbound expression, or remove it. Shown fills lstFields with each field's FieldName,
' and every handler later looks the live field up again by that name, so the form keeps no field
' of its own. isEventsActive stays False until that list is built, which stops the caption and
' combo handlers from writing back before the form is ready. Option Compare Text makes the = and
' Select Case string tests in this class ignore case, so a combo text of undefined still matches
' Undefined.
Option Compare Text

Namespace VDM
''' <summary>
''' Form whose editing state lives in its controls and in the shared grid; its only member variable
''' is the isEventsActive gate.
''' </summary>
Public Class EditPivotFields

    ''' <summary>
    ''' Gate for the handlers that push control values into a field: the caption handler and both
    ''' combo handlers do nothing while it is False. Shown sets it True after filling the list, and
    ''' btnRemoveField_ItemClick lowers it while rebuilding the list; if either enumeration throws,
    ''' the catch leaves it False and those handlers stay silent.
    ''' </summary>
    Private isEventsActive As Boolean = False

    ''' <summary>
    ''' Loads the selected field into the editors. isEventsActive is not lowered here, so filling
    ''' txtName and the combos can raise their change handlers, which then write the values just
    ''' shown straight back to the same field.
    ''' </summary>
    Private Sub lstFields_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFields.SelectedIndexChanged
        ' Clearing or rebuilding the list can raise this event with no selection; the check skips
        ' that case.
        If lstFields.SelectedItem IsNot Nothing Then
            ' SelectedItem is an Object holding a FieldName string; the Fields indexer resolves it
            ' to the live grid field, so every edit made through it changes the grid directly.
            Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
            txtName.Text = pvtField.Caption
            fAdjustGroupInterval(pvtField)
            fAdjustSummaryType(pvtField)
            ' Only fields whose FieldName begins with Column get the expression editor button.
            ' String.StartsWith is a .NET call, so unlike the = tests here it is not governed by
            ' Option Compare Text and stays case-sensitive.
            If pvtField.FieldName.StartsWith("Column") Then
                btnEditPivotFieldExpression.Enabled = True
            Else
                btnEditPivotFieldExpression.Enabled = False
            End If

        End If
    End Sub

    ''' <summary>
    ''' Shows a field's GroupInterval as a label in cmbGroupInterval. Each enum value maps to one
    ''' fixed label, and fChangeGroupInterval holds the exact reverse table, so adding or renaming a
    ''' label means editing both in step. For example, a field at PivotGroupInterval.Default shows
    ''' Undefined, and choosing Undefined later writes Default back. A value with no Case here
    ''' leaves the combo showing whatever the previously selected field put there.
    ''' </summary>
    Private Sub fAdjustGroupInterval(ByVal textEditorField As DevExpress.XtraPivotGrid.PivotGridField)
        With textEditorField
            Select Case .GroupInterval
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.Default
                    cmbGroupInterval.Text = "Undefined"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.Date
                    cmbGroupInterval.Text = "Date"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateDay
                    cmbGroupInterval.Text = "Year"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateDayOfWeek
                    cmbGroupInterval.Text = "Quarter"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateDayOfYear
                    cmbGroupInterval.Text = "Month"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateHour
                    cmbGroupInterval.Text = "Day of Year"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateHourMinute
                    cmbGroupInterval.Text = "Day of Week"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateHourMinuteSecond
                    cmbGroupInterval.Text = "Day of Month"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateMonth
                    cmbGroupInterval.Text = "Second"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateMonthYear
                    cmbGroupInterval.Text = "Minute"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateQuarter
                    cmbGroupInterval.Text = "Hour"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateQuarterYear
                    cmbGroupInterval.Text = "Date and Time of Day"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateWeekOfMonth
                    cmbGroupInterval.Text = "Date and Time"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateWeekOfYear
                    cmbGroupInterval.Text = "DateHour"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.DateYear
                    cmbGroupInterval.Text = "DateMinute"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.Hour
                    cmbGroupInterval.Text = "DateSecond"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.Minute
                    cmbGroupInterval.Text = "Minutes"
                Case DevExpress.XtraPivotGrid.PivotGroupInterval.Second
                    cmbGroupInterval.Text = "Seconds"
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Writes cmbGroupInterval's current text back to the field as a GroupInterval, by the reverse
    ''' of the table in fAdjustGroupInterval. Text that matches no label falls through every branch
    ''' and leaves the field's interval unchanged.
    ''' </summary>
    Private Sub fChangeGroupInterval(ByVal textEditorField As DevExpress.XtraPivotGrid.PivotGridField)
        With textEditorField
            ' Reads Text rather than SelectedItem, so a label typed into the combo counts the same
            ' as one picked from the list, as long as it matches a label here apart from case.
            Dim selectedInterval As String = cmbGroupInterval.Text
            If selectedInterval = "Undefined" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.Default
            ElseIf selectedInterval = "Date" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.Date
            ElseIf selectedInterval = "Year" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateDay
            ElseIf selectedInterval = "Quarter" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateDayOfWeek
            ElseIf selectedInterval = "Month" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateDayOfYear
            ElseIf selectedInterval = "Day of Year" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateHour
            ElseIf selectedInterval = "Day of Week" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateHourMinute
            ElseIf selectedInterval = "Day of Month" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateHourMinuteSecond
            ElseIf selectedInterval = "Second" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateMonth
            ElseIf selectedInterval = "Minute" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateMonthYear
            ElseIf selectedInterval = "Hour" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateQuarter
            ElseIf selectedInterval = "Date and Time of Day" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateQuarterYear
            ElseIf selectedInterval = "Date and Time" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateWeekOfMonth
            ElseIf selectedInterval = "DateHour" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateWeekOfYear
            ElseIf selectedInterval = "DateMinute" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.DateYear
            ElseIf selectedInterval = "DateSecond" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.Hour
            ElseIf selectedInterval = "Minutes" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.Minute
            ElseIf selectedInterval = "Seconds" Then
                .GroupInterval = DevExpress.XtraPivotGrid.PivotGroupInterval.Second
            End If
        End With
    End Sub

    ''' <summary>
    ''' Pushes a newly picked group interval to the selected field; before Shown finishes or during
    ''' the list rebuild, isEventsActive blocks the write.
    ''' </summary>
    Private Sub cmbGroupInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGroupInterval.SelectedIndexChanged
        If isEventsActive = True AndAlso lstFields.SelectedItem IsNot Nothing Then
            Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
            fChangeGroupInterval(pvtField)
        End If
    End Sub

    ''' <summary>
    ''' Copies each edit of the name box into the selected field's Caption, the header text the grid
    ''' shows, while FieldName, the key the list uses, stays as it was, so the list entry does not
    ''' change. Only isEventsActive is checked here, so the lookup below expects lstFields to hold a
    ''' selection whenever the text changes.
    ''' </summary>
    Private Sub txtName_EditValueChanged(sender As Object, e As EventArgs) Handles txtName.EditValueChanged
        If isEventsActive = True Then
            Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
            pvtField.Caption = txtName.Text
        End If
    End Sub

    ''' <summary>
    ''' Picks the window icon from the running application's product name, so one form serves
    ''' several builds; two names share one icon resource and any other name takes the default
    ''' branch. Under Option Compare Text the Case labels match regardless of case.
    ''' </summary>
    Private Sub EditPivotFields_Load(sender As Object, e As EventArgs) Handles Me.Load
        Select Case Application.ProductName
            Case "ATFgi"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case "Ixp"
                Me.Icon = My.Resources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = My.Resources.VDMv7

        End Select
    End Sub

    ''' <summary>
    ''' Fills lstFields once the form is on screen, one entry per grid field in the grid's own
    ''' order, then opens the isEventsActive gate. Any exception is swallowed: the list keeps
    ''' whatever was added before it and the gate stays closed, so name and combo edits are not
    ''' written back, though the format and alignment buttons, which do not check the gate, still
    ''' act.
    ''' </summary>
    Private Sub EditPivotFields_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try
            Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField

            For Each pvtField In VDMMain.pvtDetails.Fields
                lstFields.Items.Add(pvtField.FieldName)
            Next

            ' Set only after every field is listed, so the gate opens on a complete list.
            isEventsActive = True
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes the selected field from the grid, then rebuilds lstFields from the remaining fields.
    ''' The gate is lowered before Items.Clear because clearing drops the selection and fires
    ''' selection events; with it lowered, nothing is written back while the list is empty. After
    ''' the rebuild no entry is selected, so the editors keep the removed field's values until the
    ''' user picks another field.
    ''' </summary>
    Private Sub btnRemoveField_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRemoveField.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
        ' Rebuilding the list from the grid, rather than dropping one entry, keeps it in the
        ' grid's field order.
        VDMMain.pvtDetails.Fields.Remove(pvtField)
        isEventsActive = False
        lstFields.Items.Clear()
        Dim pvtFieldTMP As DevExpress.XtraPivotGrid.PivotGridField
        Try
            For Each pvtFieldTMP In VDMMain.pvtDetails.Fields
                lstFields.Items.Add(pvtFieldTMP.FieldName)
            Next
            ' Reopened only if the loop finishes; an exception leaves it False, as in the Shown
            ' handler.
            isEventsActive = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each format button below follows one pattern: return if no field is selected, look the field
    ''' up by name, set FormatType and FormatString on its ValueFormat, then Refresh the grid so
    ''' cells are drawn in the new format. c2 is currency with two decimals in the current culture,
    ''' so 1234.5 shows as $1,234.50 under US English settings.
    ''' </summary>
    Private Sub btnFieldOptionCurrency1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCurrency1.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "c2"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Plain c uses the culture's default currency decimals, which under US English is also two, so
    ''' 1234.5 again shows as $1,234.50; it differs from c2 only under cultures with another
    ''' default.
    ''' </summary>
    Private Sub btnFieldOptionCurrency2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCurrency2.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "c"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Custom pattern with year, month and day run together in that order without separators,
    ''' giving eight digits for any date with a four-digit year.
    ''' </summary>
    Private Sub btnFieldOptionDate1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate1.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "yyyyMMdd"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' d is the culture's short date pattern, so the layout follows the machine's regional
    ''' settings.
    ''' </summary>
    Private Sub btnFieldOptionDate2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate2.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "d"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Full month name, two-digit day and four-digit year, with the month name taken from the
    ''' current culture.
    ''' </summary>
    Private Sub btnFieldOptionDate3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate3.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "MMMM dd, yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Two-digit day, abbreviated month name and four-digit year; the dot after MMM is not a format
    ''' character and is printed as written.
    ''' </summary>
    Private Sub btnFieldOptionDate4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate4.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "dd MMM. yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Puts the full weekday name in front of the long month, day and year form, all names from the
    ''' current culture.
    ''' </summary>
    Private Sub btnFieldOptionDate5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate5.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "dddd, MMMM dd, yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Month, day and year with a 24-hour clock to the second; in a custom pattern the slash and
    ''' colon print as the culture's date and time separators.
    ''' </summary>
    Private Sub btnFieldOptionDate6_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate6.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "MM/dd/yyyy HH:mm:ss"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' f5 is fixed-point with five decimals and no group separators, so 1234.5 shows as 1234.50000.
    ''' </summary>
    Private Sub btnFieldOptionNumeric1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric1.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "f5"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' n3 adds group separators and three decimals, so 1234.5 shows as 1,234.500 under US English
    ''' settings.
    ''' </summary>
    Private Sub btnFieldOptionNumeric2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric2.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "n3"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Fixed-point with six decimals, so 0.5 shows as 0.500000.
    ''' </summary>
    Private Sub btnFieldOptionNumeric3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric3.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "f6"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Number format with four decimals, so 1234.5 shows as 1,234.5000 under US English settings.
    ''' </summary>
    Private Sub btnFieldOptionNumeric4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric4.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "n4"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' p multiplies by 100 before printing, so a value must be a fraction to read as a percentage;
    ''' with five decimals 0.1234 shows as 12.34000 with the culture's percent sign.
    ''' </summary>
    Private Sub btnFieldOptionPercentage1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage1.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "p5"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' p with no precision uses the culture's default percent decimals, two under US English, so
    ''' 0.1234 shows as 12.34 with the percent sign.
    ''' </summary>
    Private Sub btnFieldOptionPercentage2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage2.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "p"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Custom pattern: the % also multiplies by 100, and #0.00 forces at least one integer digit
    ''' and exactly two decimals, so 0.1234 shows as 12.34% and 0.005 as 0.50%.
    ''' </summary>
    Private Sub btnFieldOptionPercentage3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage3.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.Numeric
        pvtField.ValueFormat.FormatString = "#0.00%"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' The three alignment buttons change only the horizontal alignment of the field's cell text
    ''' and leave ValueFormat as it is; Near is the left edge in a left-to-right layout.
    ''' </summary>
    Private Sub btnFieldOptionLeft_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionLeft.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Near
        VDMMain.pvtDetails.Refresh()
    End Sub

    Private Sub btnFieldOptionCenter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCenter.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Far is the right edge in a left-to-right layout.
    ''' </summary>
    Private Sub btnFieldOptionRight_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionRight.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' T and t are the culture's long and short time patterns; under US English the long one
    ''' includes seconds and the short one does not.
    ''' </summary>
    Private Sub btnFieldOptionTime1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime1.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "T"
        VDMMain.pvtDetails.Refresh()
    End Sub

    Private Sub btnFieldOptionTime2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime2.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "t"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' 12-hour clock with two-digit hour and minute and the culture's AM/PM designator, so a
    ''' quarter past two in the afternoon shows as 02:15 PM under US English.
    ''' </summary>
    Private Sub btnFieldOptionTime3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime3.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        pvtField.ValueFormat.FormatString = "hh:mm tt"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Sets the format type to None, so cells fall back to each value's default text.
    ''' </summary>
    Private Sub btnFieldOptionText_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionText.ItemClick
        If lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)

        pvtField.ValueFormat.FormatType = DevExpress.Utils.FormatType.None
        pvtField.ValueFormat.FormatString = ""
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the grid's built-in unbound expression editor for the selected field. It does not
    ''' check for a selection itself; the button is enabled only while a field whose FieldName
    ''' starts with Column is selected.
    ''' </summary>
    Private Sub btnEditPivotFieldExpression_Click(sender As Object, e As EventArgs) Handles btnEditPivotFieldExpression.Click
        Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
        VDMMain.pvtDetails.ShowUnboundExpressionEditor(pvtField)
    End Sub

    ''' <summary>
    ''' Same gate as the group interval combo: writes the chosen summary display mode to the
    ''' selected field only after Shown has finished and while a field is selected.
    ''' </summary>
    Private Sub cmbSummaryMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSummaryMode.SelectedIndexChanged
        If isEventsActive = True AndAlso lstFields.SelectedItem IsNot Nothing Then
            Dim pvtField As DevExpress.XtraPivotGrid.PivotGridField = VDMMain.pvtDetails.Fields(lstFields.SelectedItem)
            fChangeSummaryType(pvtField)
        End If

    End Sub

    ''' <summary>
    ''' Shows a field's SummaryDisplayType in cmbSummaryMode; unlike fAdjustGroupInterval it assigns
    ''' SelectedItem, while fChangeSummaryType reads Text, and that method holds the reverse table,
    ''' so labels must be edited in both. A field at PivotSummaryDisplayType.Default shows
    ''' Undefined, and picking Undefined writes Default back. A display type with no Case here
    ''' leaves the combo on its previous value.
    ''' </summary>
    Private Sub fAdjustSummaryType(ByVal textEditorField As DevExpress.XtraPivotGrid.PivotGridField)
        With textEditorField
            Select Case .SummaryDisplayType
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Default
                    cmbSummaryMode.SelectedItem = "Undefined"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.AbsoluteVariation
                    cmbSummaryMode.SelectedItem = "Difference From"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentVariation
                    cmbSummaryMode.SelectedItem = "Percent Of Row"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumn
                    cmbSummaryMode.SelectedItem = "Percent Of Column"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumnGrandTotal
                    cmbSummaryMode.SelectedItem = "Percent Of Grand Total"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRow
                    cmbSummaryMode.SelectedItem = "Rank Larges To Smallest"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRowGrandTotal
                    cmbSummaryMode.SelectedItem = "Rank Smallest To Largest"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfGrandTotal
                    cmbSummaryMode.SelectedItem = "Running Total In"
                Case DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Index
                    cmbSummaryMode.SelectedItem = "Percentage Total Column"
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Maps cmbSummaryMode's text back to a SummaryDisplayType by the reverse of
    ''' fAdjustSummaryType's table; text that matches no label, apart from case, leaves the field's
    ''' display type unchanged.
    ''' </summary>
    Private Sub fChangeSummaryType(ByVal textEditorField As DevExpress.XtraPivotGrid.PivotGridField)
        With textEditorField
            Dim selectedItem As String = cmbSummaryMode.Text
            If selectedItem = "Undefined" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Default
            ElseIf selectedItem = "Difference From" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.AbsoluteVariation
            ElseIf selectedItem = "Percent Of Row" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentVariation
            ElseIf selectedItem = "Percent Of Column" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumn
            ElseIf selectedItem = "Percent Of Grand Total" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumnGrandTotal
            ElseIf selectedItem = "Rank Larges To Smallest" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRow
            ElseIf selectedItem = "Rank Smallest To Largest" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRowGrandTotal
            ElseIf selectedItem = "Running Total In" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfGrandTotal
            ElseIf selectedItem = "Percentage Total Column" Then
                .SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Index
            End If

        End With
    End Sub

End Class
End Namespace
