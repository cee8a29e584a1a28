' Draws double-chevron arrow glyphs for paint handlers, fills a list box with a parameter's
' values, and copies first-column values from a grid into a list box. AddItemToAvailableList reads
' values from the parameter's INTempList, or from a bracketed, comma-separated string, and labels
' each value through GetValueName. The insert handlers reach both controls through the sender's
' late-bound AuswahlListe, which must hold controls named "Available" and "OutputView". Option
' Compare Text makes the string "=" and "<>" tests below case-insensitive.
Option Compare Text

Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data.SqlClient
Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraEditors.Container

Namespace VDM

Partial Public Class ParameterWizard
    Inherits DevExpress.XtraEditors.XtraForm



    ''' <summary>
    ''' Draws two right-pointing chevrons on a 4-to-20 design grid, with tips at x 14 and x 20 on
    ''' the centre line y 12, each coordinate multiplied by Dpix or Dpiy. The pen is disposed here
    ''' because it is created on every paint.
    ''' </summary>
    Private Sub PaintArrowRight(sender As Object, e As PaintEventArgs)
        Dim greenpen = New Pen(Brushes.Black, 2 * Dpix)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(greenpen, New Point(14 * Dpiy, 12 * Dpix), New Point(4 * Dpiy, 4 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(14 * Dpiy, 12 * Dpix), New Point(4 * Dpiy, 20 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(20 * Dpiy, 12 * Dpix), New Point(10 * Dpiy, 4 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(20 * Dpiy, 12 * Dpix), New Point(10 * Dpiy, 20 * Dpix))
        greenpen.Dispose()
    End Sub

    ''' <summary>
    ''' Mirror image of PaintArrowRight, with the chevron tips at x 10 and x 4 pointing left.
    ''' </summary>
    Private Sub PaintArrowLeft(sender As Object, e As PaintEventArgs)
        Dim greenpen = New Pen(Brushes.Black, 2 * Dpix)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        e.Graphics.DrawLine(greenpen, New Point(10 * Dpiy, 12 * Dpix), New Point(20 * Dpiy, 4 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(10 * Dpiy, 12 * Dpix), New Point(20 * Dpiy, 20 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(4 * Dpiy, 12 * Dpix), New Point(14 * Dpiy, 4 * Dpix))
        e.Graphics.DrawLine(greenpen, New Point(4 * Dpiy, 12 * Dpix), New Point(14 * Dpiy, 20 * Dpix))
        greenpen.Dispose()
    End Sub

    Private Sub AddItemToAvailableList(TargetList As DevExpress.XtraEditors.ListBoxControl, Parameter As ViewParameter, s As String)
        Try
            ' A non-empty INTempList takes precedence, and the string s is then ignored entirely.
            If Parameter.INTempList.Count > 0 Then
                For i = 0 To Parameter.INTempList.Count - 1
                    ' Blank entries are skipped, so they never produce empty list items.
                    If Parameter.INTempList(i) <> "" Then
                        Dim ret As String = GetValueName(Parameter, Parameter.INTempList(i))
                        If ret = "" Then
                            Dim idx As Integer = TargetList.Items.Add(Parameter.INTempList(i))
                        Else
                            TargetList.Items.Add(Parameter.INTempList(i) & " - " & ret)
                        End If
                    End If

                Next
            Else
                ' s is passed ByVal, so stripping brackets and the identifier does not change the
                ' caller's string. For example, "[A],[B],", with an empty ObjectIdentifier,
                ' becomes "A,B," and splits into "A", "B" and "", and the trailing blank is
                ' skipped.
                s = s.Replace("[", "")
                s = s.Replace("]", "")
                If Parameter.ObjectIdentifier <> "" Then s = s.Replace(Parameter.ObjectIdentifier, "")
                Dim Values() As String = s.Split(New [Char]() {","c})
                For i = 0 To Values.Count - 1
                    If Values(i) <> "" Then
                        ' If ValueList maps "A" to "Alpha", the item reads "A - Alpha", while an
                        ' unmapped value is added bare.
                        Dim ret As String = GetValueName(Parameter, Values(i))
                        If ret = "" Then
                            TargetList.Items.Add(Values(i))
                        Else
                            TargetList.Items.Add(Values(i) & " - " & ret)
                        End If
                    End If
                Next

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Linear search that returns the first matching description, compared case-insensitively under
    ''' Option Compare Text. It returns "" when nothing matches, so a match whose description is
    ''' itself "" looks the same to callers.
    ''' </summary>
    Private Function GetValueName(Parameter As ViewParameter, s As String) As String
        For v = 0 To Parameter.ValueList.Count - 1
            If Parameter.ValueList(v).value = s Then
                Return Parameter.ValueList(v).description
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Copies the first-column value of each selected grid row into the list box, skipping
    ''' duplicates, then moves the selection to the row after the first selected one.
    ''' </summary>
    Private Sub insert_Click(sender As Object, e As EventArgs)
        Try
            Dim ListBox As DevExpress.XtraEditors.ListBoxControl = sender.AuswahlListe.Controls("Available")
            Dim GV As DevExpress.XtraGrid.GridControl = sender.AuswahlListe.Controls("OutputView")
            Dim GV2 As DevExpress.XtraGrid.Views.Base.ColumnView = GV.MainView

            Dim iArray() As Integer = GV2.GetSelectedRows
            ' With rows 3 and 5 selected, focus moves to row 4. With no selection, the index
            ' throws, the Catch swallows it, and nothing is added.
            Dim rowhandle As Integer = GV2.GetSelectedRows(0) + 1
            For i = 0 To iArray.Count - 1
                Dim c As String = GV2.GetRowCellValue(GV2.GetSelectedRows(i), GV2.Columns(0))
                If Not ListBox.Items.Contains(c) Then
                    ListBox.Items.Add(c)
                End If
            Next
            GV2.ClearSelection()
            GV2.FocusedRowHandle = rowhandle
            GV2.SelectRow(rowhandle)
            ' Selects the last list item, which is not necessarily the one just added when every
            ' value was a duplicate.
            ListBox.SelectedIndex = ListBox.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same steps as insert_Click and acts only on the current selection, not on every
    ''' row.
    ''' </summary>
    Private Sub insertall_Click(sender As Object, e As EventArgs)
        Try
            Dim ListBox As DevExpress.XtraEditors.ListBoxControl = sender.AuswahlListe.Controls("Available")
            Dim GV As DevExpress.XtraGrid.GridControl = sender.AuswahlListe.Controls("OutputView")
            Dim GV2 As DevExpress.XtraGrid.Views.Base.ColumnView = GV.MainView

            Dim iArray() As Integer = GV2.GetSelectedRows
            Dim rowhandle As Integer = GV2.GetSelectedRows(0) + 1
            For i = 0 To iArray.Count - 1
                Dim c As String = GV2.GetRowCellValue(GV2.GetSelectedRows(i), GV2.Columns(0))
                If Not ListBox.Items.Contains(c) Then
                    Dim idx As Integer = ListBox.Items.Add(c)
                End If
            Next
            GV2.ClearSelection()
            GV2.FocusedRowHandle = rowhandle
            GV2.SelectRow(rowhandle)
            ListBox.SelectedIndex = ListBox.Items.Count - 1
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects every grid row and copies each row's first field into the list box unless it is
    ''' already present, then clears the grid selection.
    ''' </summary>
    Private Sub insertall2_Click(sender As Object, e As EventArgs)
        Try
            Dim ListBox As DevExpress.XtraEditors.ListBoxControl = sender.AuswahlListe.Controls("Available")
            Dim qGridView As DevExpress.XtraGrid.GridControl = sender.AuswahlListe.Controls("OutputView")
            Dim qView As DevExpress.XtraGrid.Views.Base.ColumnView = qGridView.MainView
            qView.SelectAll()
            Dim rList As New ArrayList
            For s = 0 To qView.SelectedRowsCount - 1
                ' Negative handles are group rows, which have no DataRow and are skipped.
                If qView.GetSelectedRows()(s) < 0 Then Continue For
                Dim idx As Integer = rList.Add(qView.GetDataRow(qView.GetSelectedRows()(s)))
            Next
            ' Rows are collected before the list box changes. The Finally block keeps BeginUpdate
            ' and EndUpdate paired even when reading a row throws.
            Try
                qView.BeginUpdate()
                For r = 0 To rList.Count - 1
                    Dim qdw As DataRow = rList.Item(r)

                    If ListBox.Items.Contains(qdw(0)) Then
                    Else
                        ListBox.Items.Add(qdw(0))
                    End If
                Next
            Finally
                qView.EndUpdate()
            End Try
            qView.ClearSelection()
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' Performs the same steps as insertall2_Click.
    ''' </summary>
    Private Sub insertall3_Click(sender As Object, e As EventArgs)
        Try
            Dim ListBox As DevExpress.XtraEditors.ListBoxControl = sender.AuswahlListe.Controls("Available")
            Dim qGridView As DevExpress.XtraGrid.GridControl = sender.AuswahlListe.Controls("OutputView")
            Dim qView As DevExpress.XtraGrid.Views.Base.ColumnView = qGridView.MainView
            qView.SelectAll()
            Dim rList As New ArrayList
            For s = 0 To qView.SelectedRowsCount - 1
                If qView.GetSelectedRows()(s) < 0 Then Continue For
                Dim idx As Integer = rList.Add(qView.GetDataRow(qView.GetSelectedRows()(s)))
            Next
            Try
                qView.BeginUpdate()
                For r = 0 To rList.Count - 1
                    Dim qdw As DataRow = rList.Item(r)

                    If ListBox.Items.Contains(qdw(0)) Then
                    Else
                        Dim idx As Integer = ListBox.Items.Add(qdw(0))
                    End If
                Next
            Finally
                qView.EndUpdate()
            End Try
            qView.ClearSelection()
        Catch ex As Exception
        End Try

    End Sub

End Class
End Namespace
