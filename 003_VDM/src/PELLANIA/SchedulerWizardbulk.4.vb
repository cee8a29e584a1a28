' Draws chevron glyphs on picture editors, scaled by DisplayScale, and fills list boxes either
' from a comma-separated value list or from the first column of grid rows. The three click
' handlers find their list box and grid through sender.Tag.Item("ListBox") and
' sender.Tag.Item("Grid"), so each sender's Tag must expose both keys. Under Option Compare Text,
' the = and <> string comparisons here ignore case, but ListBox Items.Contains does not. Every
' handler swallows exceptions, so a failure leaves the list partly filled and shows nothing.
Option Compare Text
Imports PELLANIA.Helpers
Imports DevExpress.XtraLayout
Imports DevExpress.Utils
Imports DevExpress.XtraVerticalGrid
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraBars
Imports DevExpress.CodeParser
Imports DevExpress.Persistent.Base
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports DevExpress.XtraSpellChecker
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports System.Web
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports DevExpress.Pdf
Namespace PELLANIA
Partial Public Class SchedulerWizardbulk
    Inherits DevExpress.XtraEditors.XtraForm

#Region "  Grid and BackgroundworkerDesign  "
#Region "right arrow workflow"

#Region "Kann einsetzen"
    ''' <summary>
    ''' Draws a single right-pointing chevron whose tip is at (16,12) and whose arms end at (6,4)
    ''' and (6,20), in unscaled units. At ScaleHorizontal 1.5 the tip's x becomes 24, and the pen
    ''' width follows the vertical scale only.
    ''' </summary>
    Private Sub PictureEdit1_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim pencolor As Pen = New Pen(Brushes.Black, 2 * DisplayScale.ScaleVertical)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(pencolor, New Point(16 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(6 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(16 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(6 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        pencolor.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the mirror of PictureEdit1, a left-pointing chevron with its tip at (6,12) and its
    ''' arms ending at x=16.
    ''' </summary>
    Private Sub PictureEdit3_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim pencolor As Pen = New Pen(Brushes.Black, 2 * DisplayScale.ScaleVertical)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(pencolor, New Point(6 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(16 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(6 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(16 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        pencolor.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a double right chevron: two copies of the same arrow with tips at x=14 and x=20, so
    ''' they sit 6 units apart.
    ''' </summary>
    Private Sub PictureEdit2_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim pencolor As Pen = New Pen(Brushes.Black, 2 * DisplayScale.ScaleVertical)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(pencolor, New Point(14 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(4 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(14 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(4 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(20 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(10 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(20 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(10 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        pencolor.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a double left chevron, the mirror of PictureEdit2, with tips at x=10 and x=4.
    ''' </summary>
    Private Sub PictureEdit4_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs)
        Dim pencolor As Pen = New Pen(Brushes.Black, 2 * DisplayScale.ScaleVertical)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(pencolor, New Point(10 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(20 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(10 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(20 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(4 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(14 * DisplayScale.ScaleHorizontal, 4 * DisplayScale.ScaleVertical))
        e.Graphics.DrawLine(pencolor, New Point(4 * DisplayScale.ScaleHorizontal, 12 * DisplayScale.ScaleVertical), New Point(14 * DisplayScale.ScaleHorizontal, 20 * DisplayScale.ScaleVertical))
        pencolor.Dispose()
    End Sub

#End Region

    ''' <summary>
    ''' Appends one list item per non-empty comma-separated entry and never clears existing items.
    ''' An entry with a description is shown as value, View_RightArrow, then description. For
    ''' example, "A,B," where B has the description "Beta" yields "A" and "B→Beta"; the trailing
    ''' empty entry is skipped.
    ''' </summary>
    Private Sub FillListboxwithValuelist(listboxcontrol As DevExpress.XtraEditors.ListBoxControl, parameter As ViewParameter, valuelist As String)
        Try
            ' The markers are removed from the whole string before splitting, so they vanish
            ' wherever they occur, not only as whole entries.
            valuelist = valuelist.Replace(Viewvariant.View_True, "")
            valuelist = valuelist.Replace(Viewvariant.View_False, "")
            ' String.Replace throws on an empty search value, so a blank identifier, or Nothing
            ' (which equals "" in VB), is skipped.
            If parameter.ObjectIdentifier <> "" Then valuelist = valuelist.Replace(parameter.ObjectIdentifier, "")
            Dim arrValueList() As String = valuelist.Split(",")
            For n = 0 To arrValueList.Count - 1
                If arrValueList(n) <> "" Then
                    Select Case True
                        Case Else
                            ' An empty result means no match was found, so the bare value is
                            ' shown.
                            Dim descripion As String = GetDescriptionFromValueInValueList(parameter, arrValueList(n))
                            If descripion = "" Then
                                listboxcontrol.Items.Add(arrValueList(n))
                            Else
                                listboxcontrol.Items.Add(arrValueList(n) & Viewvariant.View_RightArrow & descripion)
                            End If
                    End Select
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Linear search in which the first matching Value wins, compared without case under Option
    ''' Compare Text. It returns "" when nothing matches, so an entry whose Description is itself ""
    ''' looks the same as a miss to the caller.
    ''' </summary>
    Private Function GetDescriptionFromValueInValueList(parameter As ViewParameter, valuelist As String) As String
        For n = 0 To parameter.ValueList.Count - 1
            If parameter.ValueList(n).Value = valuelist Then
                Return (parameter.ValueList(n).Description)
            End If
        Next
        Return ("")
    End Function

#Region "constraint"


    ''' <summary>
    ''' Copies the first-column value of each selected grid row into the list box, skipping values
    ''' already present, then steps the grid selection one row down so repeated clicks walk the
    ''' grid. With no rows selected, GetSelectedRows(0) throws, the exception is caught, and nothing
    ''' changes.
    ''' </summary>
    Private Sub DropDownContraintsbulk_Click(sender As Object, e As EventArgs)
        Try
            Dim listboxcontrol As DevExpress.XtraEditors.ListBoxControl = CType(sender.Tag.Item("ListBox"), DevExpress.XtraEditors.ListBoxControl)

            Dim View As ColumnView = CType(CType(sender.Tag.Item("Grid"), GridControl).MainView, ColumnView)
            Dim srows() As Integer = View.GetSelectedRows
            Dim i As Integer
            ' Taken from the first entry of the selected-rows array. For example, if rows 3 and 5
            ' are selected in that order, focus moves to row 4.
            Dim NewRowScrollPosition As Integer = View.GetSelectedRows(0) + 1 'to scroll one down

            For i = 0 To srows.Count - 1
                Dim text As String = CType(View.GetRowCellValue(View.GetSelectedRows(i), View.Columns(0)), String)

                ' Contains compares items exactly, so "abc" and "ABC" both get added despite
                ' Option Compare Text.
                If listboxcontrol.Items.Contains(text) = True Then
                    Select Case True
                        Case Else
                    End Select
                Else
                    listboxcontrol.Items.Add(text)
                End If

            Next
            ' Selection is replaced, not extended, so the next click copies only the new row.
            View.ClearSelection()
            View.FocusedRowHandle = NewRowScrollPosition
            View.SelectRow(NewRowScrollPosition)

            ' Selects the last item, which is the newest addition whenever anything was added.
            listboxcontrol.SelectedIndex = listboxcontrol.Items.Count - 1
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs the same steps as DropDownContraintsbulk_Click as a separate handler, with the same Tag
    ''' keys and the same one-row step down.
    ''' </summary>
    Private Sub DropDownContraintsbulk_Click2(sender As Object, e As EventArgs)
        Try
            Dim listboxcontrol As DevExpress.XtraEditors.ListBoxControl = CType(sender.Tag.Item("ListBox"), DevExpress.XtraEditors.ListBoxControl)

            Dim View As ColumnView = CType(CType(sender.Tag.Item("Grid"), GridControl).MainView, ColumnView)
            Dim srows() As Integer = View.GetSelectedRows
            Dim i As Integer
            Dim NewRowScrollPosition As Integer = View.GetSelectedRows(0) + 1 'to scroll one down

            For i = 0 To srows.Count - 1
                Dim text As String = CType(View.GetRowCellValue(View.GetSelectedRows(i), View.Columns(0)), String)

                If listboxcontrol.Items.Contains(text) = True Then
                    Select Case True
                        Case Else
                    End Select
                Else
                    listboxcontrol.Items.Add(text)
                End If

            Next
            View.ClearSelection()
            View.FocusedRowHandle = NewRowScrollPosition
            View.SelectRow(NewRowScrollPosition)

            listboxcontrol.SelectedIndex = listboxcontrol.Items.Count - 1
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies the first column of every data row in the grid into the list box, skipping values
    ''' already listed. Unlike the other two handlers, it moves no focus and selects no list item,
    ''' and it clears the grid selection afterwards.
    ''' </summary>
    Private Sub DropDownContraintsbulkAllRows_Click(sender As Object, e As EventArgs)
        Try
            Dim listboxcontrol As DevExpress.XtraEditors.ListBoxControl = CType(sender.Tag.Item("ListBox"), DevExpress.XtraEditors.ListBoxControl)

            Dim View As ColumnView = CType(CType(sender.Tag.Item("Grid"), GridControl).MainView, ColumnView)

            ' Set the selection to all rows
            View.SelectAll()

            ' Rows are gathered first, so the add loop below does not depend on the selection
            ' while the view is being updated.
            Dim selectedRows As New ArrayList
            For i = 0 To View.SelectedRowsCount - 1
                ' Negative handles are group rows, which have no DataRow, so they are left out.
                If View.GetSelectedRows()(i) < 0 Then
                    ' This row is within a group row
                Else
                    selectedRows.Add(View.GetDataRow(View.GetSelectedRows()(i)))
                End If
            Next i
            Try
                ' Call this method to avoid a firing of SelectionChangedEvent
                View.BeginUpdate()

                For Each dataRow As DataRow In selectedRows
                    ' Item(0) is an object, so duplicates are found with Equals on the boxed
                    ' value.
                    If listboxcontrol.Items.Contains(dataRow.Item(0)) = True Then
                        Continue For
                    Else
                        listboxcontrol.Items.Add(dataRow.Item(0))
                    End If

                Next dataRow
            Finally
                ' EndUpdate runs in Finally so the view is not left locked if adding an item
                ' throws.
                View.EndUpdate()
            End Try
            ' Undoes the SelectAll made above, so the grid ends with no rows selected.
            View.ClearSelection()

        Catch ex As Exception

        End Try

    End Sub


#End Region

#End Region
#End Region

End Class

End Namespace
