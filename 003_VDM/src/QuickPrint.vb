' Holds shared module-level state for quick-printing the details and summary grid views.
' BeginDetailsQuickPrint and BeginSumaryQuickPrint reset the string formats, helper controls, page
' counter, row position and new-page flag. Each must run before a print run, because the page and
' footer routines read that state instead of receiving it as arguments. The summary variant also
' totals the column widths of the summary view. DrawFooterDVGSummary works out the total page
' count only on page 1 and reuses it on every later page.
Option Compare Text

Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraPrinting

Module QuickPrint

    ''' <summary>
    ''' Total page count as text. It is set only while nPageNo is 1, so it has to persist across
    ''' PrintPage calls.
    ''' </summary>
    Dim lPageNo As String = ""

    Dim sPageNo As String = ""

    ''' <summary>
    ''' Read once when the module is first initialized, so later changes to CQVFileName are not
    ''' picked up here.
    ''' </summary>
    Dim Header As String = GlobalVars.CQVFileName

    Dim HeaderS As String

    Dim columCount As Long

    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 1001 by 9 strings.
    ''' </summary>
    Dim rows(1000, 8) As String

    Dim row As String

    Dim oStringFormat As StringFormat

    Dim oStringFormatComboBox As StringFormat

    Dim oButton As Button

    Dim oCheckbox As CheckBox

    Dim oComboBox As ComboBox

    Dim nTotalWidth As Short

    Dim nRowPos As Short

    Dim NewPage As Boolean

    Dim nPageNo As Short

    ''' <summary>
    ''' Captured once when the module is initialized, from whichever view was focused at that
    ''' moment. Later focus changes do not update it.
    ''' </summary>
    Dim dvgSummaryView As ColumnView = CType(VDMMain.dvgSummary.FocusedView, ColumnView)

    Sub BeginDetailsQuickPrint()

        oStringFormat = New StringFormat()

        oStringFormat.Alignment = StringAlignment.Near

        oStringFormat.LineAlignment = StringAlignment.Center

        oStringFormat.Trimming = StringTrimming.EllipsisCharacter

        oStringFormatComboBox = New StringFormat()

        oStringFormatComboBox.LineAlignment = StringAlignment.Center

        oStringFormatComboBox.FormatFlags = StringFormatFlags.NoWrap

        oStringFormatComboBox.Trimming = StringTrimming.EllipsisCharacter

        oButton = New Button

        oCheckbox = New CheckBox

        oComboBox = New ComboBox

        nTotalWidth = 0

        nPageNo = 1

        NewPage = True

        nRowPos = 0

    End Sub

    Sub QuickPrintDetailsPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

    End Sub

    Private Sub DrawFooter(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal RowsPerPage As Integer)

    End Sub

    Sub BeginSumaryQuickPrint()

        oStringFormat = New StringFormat()

        oStringFormat.Alignment = StringAlignment.Near

        oStringFormat.LineAlignment = StringAlignment.Center

        oStringFormat.Trimming = StringTrimming.EllipsisCharacter

        oStringFormatComboBox = New StringFormat()

        oStringFormatComboBox.LineAlignment = StringAlignment.Center

        oStringFormatComboBox.FormatFlags = StringFormatFlags.NoWrap

        oStringFormatComboBox.Trimming = StringTrimming.EllipsisCharacter

        oButton = New Button

        oCheckbox = New CheckBox

        oComboBox = New ComboBox

        nTotalWidth = 0

        ' Adds every column's Width from the summary view into nTotalWidth.
        For Each objColumn As GridColumn In dvgSummaryView.Columns

            nTotalWidth += objColumn.Width

        Next

        nPageNo = 1

        NewPage = True

        nRowPos = 0

    End Sub

    Sub QuickPrintSummaryPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)

    End Sub

    ''' <summary>
    ''' Draws the date and time at the left edge and "n of total" at the right edge, 31 units below
    ''' the bottom margin.
    ''' </summary>
    Private Sub DrawFooterDVGSummary(ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByVal RowsPerPage As Integer)

        Dim PageNum As String

        If nPageNo = 1 Then

            ' Example: 101 rows at 25 per page gives Ceiling(100 / 25) = 4. With one row the
            ' result is 0, which the next check raises to "1".
            lPageNo = Math.Ceiling((dvgSummaryView.RowCount - 1) / RowsPerPage).ToString

            If lPageNo = "0" Then

                lPageNo = "1"

            End If

            PageNum = nPageNo.ToString() + " of " + lPageNo

        Else

            PageNum = nPageNo.ToString() + " of " + lPageNo

        End If

        ' Compose the footer text to be printed.

        e.Graphics.DrawString(Now.ToLongDateString() + " " + Now.ToShortTimeString(), VDMMain.dvgSummary.Font, Brushes.Black, e.MarginBounds.Left, (e.MarginBounds.Top + e.MarginBounds.Height + 31))

        ' Right-aligns the page text by subtracting its measured width from the right margin, then
        ' moves it further left by its character count. For example, "2 of 4" shifts 6 more units
        ' left.
        e.Graphics.DrawString(PageNum, VDMMain.dvgSummary.Font, Brushes.Black, (e.MarginBounds.Left + (e.MarginBounds.Width - e.Graphics.MeasureString(PageNum, VDMMain.dvgSummary.Font, e.MarginBounds.Width).Width) - PageNum.Length), (e.MarginBounds.Top + e.MarginBounds.Height + 31))

    End Sub

End Module
