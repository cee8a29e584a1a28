' Lets the user edit the fields of the main form's pivot grid, VDMMain.pvtDetails, in place:
' caption, group interval, summary display type, value format and cell alignment. Each change is
' written straight onto the selected PivotGridField, with no apply or cancel step, and the format
' and alignment buttons refresh the grid so it redraws at once. The field list holds FieldName
' values, and every handler looks the field up again by that name through Fields.Item. The
' UpdateAvailable flag keeps the editors that write on change inert until the list is filled.
' Option Compare Text makes the string matches in the Select Case blocks below ignore case.
Option Compare Text

Imports DevExpress
Imports DevExpress.XtraPivotGrid

''' <summary>
''' The form keeps no copy of field settings; apart from UpdateAvailable, all state lives on the
''' PivotGridField objects of VDMMain.pvtDetails.
''' </summary>
Public Class EditPivotFields

    ''' <summary>
    ''' Stays False until the Shown handler has filled lstFields, and drops to False again while the
    ''' list is rebuilt after a removal; the caption, group interval and summary mode handlers write
    ''' nothing while it is False. If filling the list throws, it stays False and those three
    ''' editors never write back.
    ''' </summary>
    Dim UpdateAvailable As Boolean = False

    ''' <summary>
    ''' Loads the chosen field's current settings into the editors. Setting txtName,
    ''' cmbGroupInterval and cmbSummaryMode here can raise their change events, which then write the
    ''' same values back onto the same field, so the round trip leaves the field unchanged.
    ''' </summary>
    Private Sub lstFields_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFields.SelectedIndexChanged
        If lstFields.SelectedItem Is Nothing = False Then
            ' The list shows FieldName, so the lookup is by field name, and editing the caption
            ' does not break it.
            Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(lstFields.SelectedItem)
            Me.txtName.Text = Field.Caption
            GetCurrentGroupInterval(Field)
            GetSummaryMode(Field)
            ' Only fields whose FieldName begins with "Unbound" get the expression editor button.
            ' String.StartsWith is a .NET method, so Option Compare Text does not apply and this
            ' test is case-sensitive.
            If Field.FieldName.StartsWith("Unbound") Then
                btnEditPivotFieldExpression.Enabled = True
            Else
                btnEditPivotFieldExpression.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the field's GroupInterval in cmbGroupInterval as the enum member's name. Each label
    ''' here matches a Case in ApplyGroupInterval, so reading and writing round-trip. For a
    ''' GroupInterval that none of these branches covers, the combo text is left as it was.
    ''' </summary>
    Private Sub GetCurrentGroupInterval(ByVal Field As PivotGridField)
        If Field.GroupInterval = PivotGroupInterval.Default Then
            Me.cmbGroupInterval.Text = "Default"
        ElseIf Field.GroupInterval = PivotGroupInterval.Date Then
            Me.cmbGroupInterval.Text = "Date"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateDay Then
            Me.cmbGroupInterval.Text = "DateDay"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateDayOfWeek Then
            Me.cmbGroupInterval.Text = "DateDayOfWeek"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateDayOfYear Then
            Me.cmbGroupInterval.Text = "DateDayOfYear"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateHour Then
            Me.cmbGroupInterval.Text = "DateHour"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateHourMinute Then
            Me.cmbGroupInterval.Text = "DateHourMinute"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateHourMinuteSecond Then
            Me.cmbGroupInterval.Text = "DateHourMinuteSecond"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateMonth Then
            Me.cmbGroupInterval.Text = "DateMonth"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateMonthYear Then
            Me.cmbGroupInterval.Text = "DateMonthYear"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateQuarter Then
            Me.cmbGroupInterval.Text = "DateQuarter"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateQuarterYear Then
            Me.cmbGroupInterval.Text = "DateQuarterYear"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateWeekOfMonth Then
            Me.cmbGroupInterval.Text = "DateWeekOfMonth"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateWeekOfYear Then
            Me.cmbGroupInterval.Text = "DateWeekOfYear"
        ElseIf Field.GroupInterval = PivotGroupInterval.DateYear Then
            Me.cmbGroupInterval.Text = "DateYear"
        ElseIf Field.GroupInterval = PivotGroupInterval.Hour Then
            Me.cmbGroupInterval.Text = "Hour"
        ElseIf Field.GroupInterval = PivotGroupInterval.Minute Then
            Me.cmbGroupInterval.Text = "Minute"
        ElseIf Field.GroupInterval = PivotGroupInterval.Second Then
            Me.cmbGroupInterval.Text = "Second"
        End If
    End Sub

    ''' <summary>
    ''' Turns the combo text back into a PivotGroupInterval. Text that matches no Case leaves the
    ''' field's GroupInterval unchanged. Because of Option Compare Text the match ignores case, so
    ''' "dateyear" also selects DateYear.
    ''' </summary>
    Private Sub ApplyGroupInterval(ByVal Field As PivotGridField)
        ' Trim drops leading and trailing spaces from typed text, so " DateMonth " still matches
        ' DateMonth.
        Select Case Trim(Me.cmbGroupInterval.Text)
            Case "Default"
                Field.GroupInterval = PivotGroupInterval.Default
            Case "Date"
                Field.GroupInterval = PivotGroupInterval.Date
            Case "DateDay"
                Field.GroupInterval = PivotGroupInterval.DateDay
            Case "DateDayOfWeek"
                Field.GroupInterval = PivotGroupInterval.DateDayOfWeek
            Case "DateDayOfYear"
                Field.GroupInterval = PivotGroupInterval.DateDayOfYear
            Case "DateHour"
                Field.GroupInterval = PivotGroupInterval.DateHour
            Case "DateHourMinute"
                Field.GroupInterval = PivotGroupInterval.DateHourMinute
            Case "DateHourMinuteSecond"
                Field.GroupInterval = PivotGroupInterval.DateHourMinuteSecond
            Case "DateMonth"
                Field.GroupInterval = PivotGroupInterval.DateMonth
            Case "DateMonthYear"
                Field.GroupInterval = PivotGroupInterval.DateMonthYear
            Case "DateQuarter"
                Field.GroupInterval = PivotGroupInterval.DateQuarter
            Case "DateQuarterYear"
                Field.GroupInterval = PivotGroupInterval.DateQuarterYear
            Case "DateWeekOfMonth"
                Field.GroupInterval = PivotGroupInterval.DateWeekOfMonth
            Case "DateWeekOfYear"
                Field.GroupInterval = PivotGroupInterval.DateWeekOfYear
            Case "DateYear"
                Field.GroupInterval = PivotGroupInterval.DateYear
            Case "Hour"
                Field.GroupInterval = PivotGroupInterval.Hour
            Case "Minute"
                Field.GroupInterval = PivotGroupInterval.Minute
            Case "Second"
                Field.GroupInterval = PivotGroupInterval.Second
        End Select
    End Sub

    ''' <summary>
    ''' Writes the chosen interval only once the list is filled and a field is selected. The field
    ''' is looked up again by name on every change rather than held between events.
    ''' </summary>
    Private Sub cmbGroupInterval_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbGroupInterval.SelectedIndexChanged
        If (UpdateAvailable = True) AndAlso Me.lstFields.SelectedItem IsNot Nothing Then
            Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
            ApplyGroupInterval(Field)
        End If
    End Sub

    ''' <summary>
    ''' Copies the edited text into the selected field's Caption on each edit, so the grid header
    ''' follows the typing. Only FieldName is shown in lstFields, so the list entry does not change
    ''' when the caption does.
    ''' </summary>
    Private Sub txtName_EditValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtName.EditValueChanged
        If (UpdateAvailable = True) Then
            Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
            Field.Caption = Me.txtName.Text
        End If
    End Sub

    ''' <summary>
    ''' Chooses the window icon from the application's product name.
    ''' </summary>
    Private Sub EditPivotFields_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Option Compare Text makes these product-name matches ignore case. The two named products
        ' share one icon, and any other name gets AppResources.VDMv7.
        Select Case Application.ProductName
            Case "Elreria Reports™"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case "Analytics"
                Me.Icon = AppResources.zaldatro_blue_white_Y37_icon
            Case Else
                Me.Icon = AppResources.VDMv7
        End Select
    End Sub

    ''' <summary>
    ''' Fills the list when the form is first shown, adding the name of each field of the main grid
    ''' in the grid's Fields order.
    ''' </summary>
    Private Sub EditPivotFields_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Dim Field As PivotGridField
            For Each Field In VDMMain.pvtDetails.Fields
                Me.lstFields.Items.Add(Field.FieldName)
            Next
            ' Writes are enabled only after the last name is added, so the editors stay inert
            ' during the fill. An exception skips this line and is swallowed, which leaves editing
            ' off.
            UpdateAvailable = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Removes the selected field from the main grid, then rebuilds the list from the grid's
    ''' remaining fields.
    ''' </summary>
    Private Sub btnRemoveField_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnRemoveField.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        VDMMain.pvtDetails.Fields.Remove(Field)
        ' The flag goes False before the list is cleared and refilled, and comes back True only
        ' after the refill succeeds, the same pattern as the Shown handler.
        UpdateAvailable = False
        Me.lstFields.Items.Clear()
        Try
            Dim PivotField As PivotGridField
            For Each PivotField In VDMMain.pvtDetails.Fields
                Me.lstFields.Items.Add(PivotField.FieldName)
            Next
            UpdateAvailable = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Every format button below follows the same steps: skip when nothing is selected, set
    ''' FormatType first, then the .NET format string, then Refresh the grid so the new format
    ''' shows. Currency takes its symbol and separators from the current culture; 1234.56 shows as
    ''' $1,235 in en-US.
    ''' </summary>
    Private Sub btnFieldOptionCurrency1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCurrency1.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "c0"                  'specifies no digit after the comma
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Currency with two decimals: 1234.5 shows as $1,234.50 in en-US.
    ''' </summary>
    Private Sub btnFieldOptionCurrency2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCurrency2.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "c2"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' In these custom date strings "/" stands for the culture's date separator, so en-US output is
    ''' a two-digit month, two-digit day and four-digit year, separated by slashes.
    ''' </summary>
    Private Sub btnFieldOptionDate1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate1.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "MM/dd/yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Same order as the format above, but with a two-digit year.
    ''' </summary>
    Private Sub btnFieldOptionDate2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate2.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "MM/dd/yy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' MMMM spells out the full month name in the current culture, followed by a two-digit day and
    ''' the four-digit year.
    ''' </summary>
    Private Sub btnFieldOptionDate3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate3.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "MMMM dd yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Full month name and year only; the day is dropped.
    ''' </summary>
    Private Sub btnFieldOptionDate4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate4.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "MMMM yyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Eight digits with no separators, year first, so the text sorts in date order.
    ''' </summary>
    Private Sub btnFieldOptionDate5_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate5.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "yyyyMMdd"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Eight digits with no separators, month first, then day, then year.
    ''' </summary>
    Private Sub btnFieldOptionDate6_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionDate6.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "MMddyyyy"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' N0 rounds to a whole number and adds culture group separators: 1234.56 shows as 1,235 in
    ''' en-US.
    ''' </summary>
    Private Sub btnFieldOptionNumeric1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric1.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "N0"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' The custom pattern groups thousands and rounds to a whole number: 1234.56 shows as 1,235,
    ''' and 0 shows as 0 because of the final 0 placeholder.
    ''' </summary>
    Private Sub btnFieldOptionNumeric2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric2.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "##,0"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' N2 gives two decimals with grouping: 1234.5 shows as 1,234.50.
    ''' </summary>
    Private Sub btnFieldOptionNumeric3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric3.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "N2"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Custom pattern with two fixed decimals: 1234.5 shows as 1,234.50 and 0 shows as 0.00.
    ''' </summary>
    Private Sub btnFieldOptionNumeric4_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionNumeric4.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "##,0.00"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' The P formats multiply by 100 and add the culture's percent sign, so the field is expected
    ''' to hold ratios: 0.256 shows as 26 percent here. The spacing before the sign depends on the
    ''' culture.
    ''' </summary>
    Private Sub btnFieldOptionPercentage1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage1.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "P0"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' One decimal place: 0.2567 shows as 25.7 percent.
    ''' </summary>
    Private Sub btnFieldOptionPercentage2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage2.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "P1"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Two decimal places: 0.2567 shows as 25.67 percent.
    ''' </summary>
    Private Sub btnFieldOptionPercentage3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionPercentage3.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.Numeric
        Field.ValueFormat.FormatString = "P2"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Sets only the cell text alignment in this field's appearance. Near is the left side in
    ''' left-to-right layouts, and Far, used below, is the right.
    ''' </summary>
    Private Sub btnFieldOptionLeft_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionLeft.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.Appearance.Cell.TextOptions.HAlignment = Utils.HorzAlignment.Near
        VDMMain.pvtDetails.Refresh()
    End Sub

    Private Sub btnFieldOptionCenter_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionCenter.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.Appearance.Cell.TextOptions.HAlignment = Utils.HorzAlignment.Center
        VDMMain.pvtDetails.Refresh()
    End Sub

    Private Sub btnFieldOptionRight_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionRight.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.Appearance.Cell.TextOptions.HAlignment = Utils.HorzAlignment.Far
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' HH is a 24-hour clock with a leading zero, so five past two in the afternoon shows as 14:05.
    ''' </summary>
    Private Sub btnFieldOptionTime1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime1.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "HH:mm"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' h is a 12-hour clock without a leading zero, and tt is the culture's AM/PM designator: 14:05
    ''' shows as 2:05 PM in en-US.
    ''' </summary>
    Private Sub btnFieldOptionTime2_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime2.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "h:mm tt"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Adds seconds to the 12-hour form: 14:05:09 shows as 2:05:09 PM.
    ''' </summary>
    Private Sub btnFieldOptionTime3_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionTime3.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.DateTime
        Field.ValueFormat.FormatString = "h:mm:ss tt"
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Clears both the format type and the format string, so the grid shows the value without any
    ''' format pattern.
    ''' </summary>
    Private Sub btnFieldOptionText_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnFieldOptionText.ItemClick
        If Me.lstFields.SelectedItem Is Nothing Then Exit Sub
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        Field.ValueFormat.FormatType = Utils.FormatType.None
        Field.ValueFormat.FormatString = ""
        VDMMain.pvtDetails.Refresh()
    End Sub

    ''' <summary>
    ''' Opens the grid's own expression editor for the selected field. Precondition: a field is
    ''' selected. The button is enabled in lstFields_SelectedIndexChanged only for fields whose name
    ''' starts with "Unbound".
    ''' </summary>
    Private Sub btnEditPivotFieldExpression_Click(sender As Object, e As EventArgs) Handles btnEditPivotFieldExpression.Click
        Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
        VDMMain.pvtDetails.ShowUnboundExpressionEditor(Field)
    End Sub

    ''' <summary>
    ''' Uses the same gating as the group interval combo: it writes only after the list is filled
    ''' and while a field is selected.
    ''' </summary>
    Private Sub cmbSummaryMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSummaryMode.SelectedIndexChanged
        If (UpdateAvailable = True) AndAlso Me.lstFields.SelectedItem IsNot Nothing Then
            Dim Field As PivotGridField = VDMMain.pvtDetails.Fields.Item(Me.lstFields.SelectedItem)
            ApplySummaryMode(Field)
        End If
    End Sub

    ''' <summary>
    ''' Maps the combo's label text to a PivotSummaryDisplayType; for example, "Percent of the Row
    ''' Total" sets PercentOfRow. Unlike ApplyGroupInterval the text is not trimmed, so only an
    ''' exact label matches (case aside, under Option Compare Text). Any other text leaves the field
    ''' as it was.
    ''' </summary>
    Private Sub ApplySummaryMode(ByVal Field As PivotGridField)
        Select Case Me.cmbSummaryMode.Text
            Case "Default"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Default
            Case "Absolute Variation"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.AbsoluteVariation
            Case "Percent Variation"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentVariation
            Case "Percent of the Column Total"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumn
            Case "Percent of the Column Grand Total"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumnGrandTotal
            Case "Percent of the Row Total"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRow
            Case "Percent of the Row Grand Total"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRowGrandTotal
            Case "Percent of the Grand Total"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfGrandTotal
            Case "Index"
                Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Index
        End Select
    End Sub

    ''' <summary>
    ''' Does the reverse of ApplySummaryMode by selecting the combo item whose label maps to the
    ''' field's display type. The labels must stay identical in both methods, or a value read here
    ''' would not map back. A display type not listed leaves the combo selection unchanged.
    ''' </summary>
    Private Sub GetSummaryMode(ByVal Field As PivotGridField)
        If (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Default) Then
            cmbSummaryMode.SelectedItem = "Default"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.AbsoluteVariation) Then
            cmbSummaryMode.SelectedItem = "Absolute Variation"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentVariation) Then
            cmbSummaryMode.SelectedItem = "Percent Variation"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumn) Then
            cmbSummaryMode.SelectedItem = "Percent of the Column Total"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfColumnGrandTotal) Then
            cmbSummaryMode.SelectedItem = "Percent of the Column Grand Total"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRow) Then
            cmbSummaryMode.SelectedItem = "Percent of the Row Total"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfRowGrandTotal) Then
            cmbSummaryMode.SelectedItem = "Percent of the Row Grand Total"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.PercentOfGrandTotal) Then
            cmbSummaryMode.SelectedItem = "Percent of the Grand Total"
        ElseIf (Field.SummaryDisplayType = DevExpress.Data.PivotGrid.PivotSummaryDisplayType.Index) Then
            cmbSummaryMode.SelectedItem = "Index"
        End If
    End Sub

End Class
