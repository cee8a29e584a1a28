' Ribbon button handlers that apply one number, percentage or date display pattern to the data the
' user picked, in whichever view is showing. Each handler checks which page of NavigationFrameMain
' is selected: the details grid (dvgReportResults), the summary grid (dvgSummary) or the pivot. On
' a grid page it finds the column named by SelectedColumnName in that control's main view, then
' sets the format type, the pattern and right alignment, and passes a category and a short code to
' RememberFormatting. On the pivot page it changes the data field of the cell held in
' PivotHitInfo. SelectedColumnName or PivotHitInfo must therefore be set before a button is
' clicked, and each handler swallows any exception it meets.
Imports System.Net.Mail
Imports DevExpress.XtraBars.Docking2010.Views
Imports DevExpress.XtraBars.Docking2010.Views.Tabbed
Imports DevExpress.XtraTreeList.Nodes
Imports System.Environment
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils.Frames
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.ButtonPanel
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Data.Filtering
Imports DevExpress.Data.Filtering.Helpers
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraReports.UserDesigner
Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraCharts.Native
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPivotGrid.Data
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraCharts
Imports DevExpress.XtraBars
Imports DevExpress.AIIntegration.WinForms.Chat
Imports DevExpress.XtraEditors.Popup
Imports DevExpress.XtraRichEdit.Menu
Imports DevExpress.XtraPivotGrid.Customization
Imports System.Runtime.Versioning
Imports DevExpress.XtraPivotGrid.Localization
Imports DevExpress.XtraGrid.Menu

Partial Public Class VDMMain
    Inherits DevExpress.XtraBars.Ribbon.RibbonForm


    ''' <summary>
    ''' Formats the chosen values as plain numbers with exactly two decimals and no group
    ''' separators, so 3 shows as 3.00 and 1234567.8 as 1234567.80. In a custom pattern the point
    ''' stands for the culture's decimal separator, so a culture using a comma shows 3,00.
    ''' </summary>
    Private Sub BtnNumeric3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnNumeric3.ItemClick

        ' One Try covers all three branches. A failure anywhere, such as a name with no matching
        ' column or a pivot hit without a cell, ends the handler with nothing shown to the user.
        ' Settings made before the failing line stay in place.
        Try

            ' Only the page shown at click time decides which control changes. If none of the
            ' three pages is selected, nothing changes and nothing is recorded.
            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Numeric Format Type with 2 decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                ' The Dim above narrows MainView to GridView, and a view of another kind would
                ' throw into the Catch. The column is looked up by the string in
                ' SelectedColumnName, so that string must match a column of the details view.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                ' The custom pattern "0.00" forces a digit before the point. So 1234.5
                ' shows as "1234.50", and 0.5 shows as "0.50" with a leading zero.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "0.00"


                ' Far puts the text at the right edge in a left-to-right layout. With a fixed two
                ' decimals, values of different size still end at the same place.
                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' RememberFormatting is given the category and this button's code, not the pattern
                ' string that was just applied.
                RememberFormatting("Numeric", "N2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Numeric Format Type with 2 decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                ' Same steps as the details branch, but on the summary grid's view.
                ' SelectedColumnName must name a column there, and a column with the same name in
                ' the details grid is left unchanged.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "0.00"


                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' The arguments are the same as in the details branch, so RememberFormatting is
                ' not told which grid was changed.
                RememberFormatting("Numeric", "N2")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                ' The pivot branch does not use SelectedColumnName. It relies on PivotHitInfo,
                ' which must already hold a hit on a data cell.
                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                ' The format is set on the cell's data field, not on the single cell, so every
                ' data cell bound to that field takes the new pattern.
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                PivotGridField1.CellFormat.FormatString = "0.00"

                ' The pivot branch changes only the field's cell format and cell alignment. No
                ' RememberFormatting call follows it.
                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Same three-way dispatch as BtnNumeric3, but with a pattern that adds group separators.
    ''' </summary>
    Private Sub BtnNumeric4_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnNumeric4.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Numeric Format Type with 2 decimal places and thousands separators. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                ' The comma between digit placeholders turns on grouping, and the 0 before the
                ' point keeps a leading zero. In a culture that uses comma and point, 1234567.891
                ' shows as 1,234,567.89 and 0.5 as 0.50.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "##,0.00"


                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' NC2 is the code recorded for the grouped pattern, so it stays apart from the N2
                ' that BtnNumeric3 records.
                RememberFormatting("Numeric", "NC2")


            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Numeric Format Type with 2 decimal places and thousands separators. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                ' Same grouped pattern, applied to the summary grid's column.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "##,0.00"


                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Numeric", "NC2")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                ' The pivot field gets the same grouped pattern as the grids, for every data cell
                ' of that field.
                PivotGridField1.CellFormat.FormatString = "##,0.00"
                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' P is the standard percent specifier. It multiplies the value by 100, and the digit after it
    ''' sets the number of decimals, so 0.256 shows as 26 with the culture's percent sign. The
    ''' column must hold fractions, because a stored 25 comes out as 2500 percent.
    ''' </summary>
    Private Sub BtnP1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP1.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Percentage Format with no decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                ' The format type stays Numeric because P is a numeric format string, not a format
                ' type of its own.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P0"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' For the percentage buttons the recorded code is the same text as the pattern
                ' applied.
                RememberFormatting("Percentage", "P0")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Percentage Format with no decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                ' Same percent pattern on the summary grid. The multiply-by-100 rule applies here
                ' as well.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P0"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Percentage", "P0")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                ' The field of the hit cell takes P0, so every data cell bound to that field is
                ' scaled by 100.
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                PivotGridField1.CellFormat.FormatString = "P0"
                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' One decimal after scaling: 0.2567 shows as 25.7 and 1 shows as 100.0, each with the
    ''' culture's percent sign.
    ''' </summary>
    Private Sub BtnP2_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP2.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Percentage Format with 1 decimal place. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                ' The digit 1 after P sets the single decimal place, and the value is rounded to
                ' that place.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P1"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Percentage", "P1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Percentage Format with 1 decimal place. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P1"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' Records the P1 code for the summary grid, the same code the details branch
                ' records.
                RememberFormatting("Percentage", "P1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField


                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                ' The pivot field gets the same one-decimal percent pattern.
                PivotGridField1.CellFormat.FormatString = "P1"
                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Two decimals after scaling: 0.2567 shows as 25.67 and 0.5 shows as 50.00, each with the
    ''' culture's percent sign.
    ''' </summary>
    Private Sub BtnP3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnP3.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Percentage Format with 2 decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                ' P2 keeps two decimals, and the value is rounded to that place.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P2"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Percentage", "P2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Percentage Format with 2 decimal places. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "P2"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Percentage", "P2")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                ' The same two-decimal percent pattern is set on the pivot field's data cells.
                PivotGridField1.CellFormat.FormatString = "P2"

                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' MM and dd pad month and day to two digits, so month 3 and day 7 become 03 and 07, and yyyy
    ''' prints four year digits. The slash stands for the culture's date separator, so a culture
    ''' using dots shows dots.
    ''' </summary>
    Private Sub BtnDate1_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate1.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Date Format Type as month/day/four-digit year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                ' The DateTime format type makes the pattern read as a date pattern instead of a
                ' numeric one.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                ' D1 is the code recorded for this date pattern. The D codes differ from the date
                ' pattern strings that are applied.
                RememberFormatting("Date", "D1")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Date Format Type as month/day/four-digit year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' Same month/day/four-digit-year pattern on the summary grid.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D1")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                ' The pivot field's data cells take the same four-digit-year date pattern.
                PivotGridField1.CellFormat.FormatString = "MM/dd/yyyy"

                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far


            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' yy keeps only the last two digits of the year, so years a century apart show the same text
    ''' even though the stored values differ.
    ''' </summary>
    Private Sub BtnDate2_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate2.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Date Format Type as month/day/two-digit year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' Same padding and culture-dependent separator as BtnDate1, with the shorter year.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D2")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Date Format Type as month/day/two-digit year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MM/dd/yy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D2")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField

                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime
                ' The pivot field gets the two-digit-year pattern for all of its data cells.
                PivotGridField1.CellFormat.FormatString = "MM/dd/yy"
                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far


            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' MMMM prints the full month name in the current culture, and dd keeps a leading zero, so day
    ''' 7 shows as 07. The parts are separated by spaces only, with no comma.
    ''' </summary>
    Private Sub BtnDate3_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate3.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Date Format Type with the month name, day and year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' Unlike the slash patterns, this one has no date separator, so only the month
                ' name changes with the culture.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMMM dd yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D3")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Date Format Type with the month name, day and year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMMM dd yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D3")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField


                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' The pivot field gets the month-name pattern, so its dates show as words, not
                ' numbers.
                PivotGridField1.CellFormat.FormatString = "MMMM dd yyyy"

                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' MMMM yyyy drops the day. All dates in one month therefore show the same text, though the
    ''' values underneath still differ.
    ''' </summary>
    Private Sub BtnDate4_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate4.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Date Format Type with the month name and year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' Month name in full, then a space, then four year digits.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMMM yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D4")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Date Format Type with the month name and year. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "MMMM yyyy"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D4")

            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField


                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' The pivot field shows month and year only. Cells from the same month look the
                ' same even when their stored dates differ.
                PivotGridField1.CellFormat.FormatString = "MMMM yyyy"

                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' yyyyMMdd always gives eight digits with no separator, year first, so month 3 and day 7 end
    ''' in 0307. With no separator in the pattern, the text does not change with the culture.
    ''' </summary>
    Private Sub BtnDate5_ItemClick(sender As Object, e As ItemClickEventArgs) Handles BtnDate5.ItemClick

        Try

            If NavigationFrameMain.SelectedPage Is NavPageDetails Then

                ' Sets the Column to a Date Format Type as year, month and day without separators. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgReportResults.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' Every part is zero-padded, so the year, month and day always sit at the same
                ' positions in the text.
                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "yyyyMMdd"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D5")

            ElseIf NavigationFrameMain.SelectedPage Is NavPageSummary Then

                ' Sets the Column to a Date Format Type as year, month and day without separators. Aligns the text to the right.

                Dim Gridview1 As DevExpress.XtraGrid.Views.Grid.GridView = dvgSummary.MainView

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Gridview1.Columns(SelectedColumnName).DisplayFormat.FormatString = "yyyyMMdd"

                Gridview1.Columns(SelectedColumnName).AppearanceCell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                RememberFormatting("Date", "D5")


            ElseIf NavigationFrameMain.SelectedPage Is NavPagePivot Then

                Dim PivotGridField1 As DevExpress.XtraPivotGrid.PivotGridField
                PivotGridField1 = PivotHitInfo.CellInfo.DataField


                PivotGridField1.CellFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                ' The pivot field gets the same eight-digit, separator-free pattern as the grids.
                PivotGridField1.CellFormat.FormatString = "yyyyMMdd"

                PivotGridField1.Appearance.Cell.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
