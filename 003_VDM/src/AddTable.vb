' Shows the tables of the selected connection in a list that is filtered as the user types, and
' hands back the chosen name. On load the form styles the filter box, lays out its controls,
' fetches the table names once, and fills the list with all of them. Each edit to the filter
' rebuilds the list from that cached set. Choosing a table by button or double click stores its
' name in Table and closes the form, so callers read Table after the form is gone.
Option Compare Text

Imports DevExpress.Utils.Svg
Imports DevExpress.XtraEditors.Repository

Public Class AddTable
    ''' <summary>
    ''' Stays empty when the form closes without a selection, so callers can treat an empty value as
    ''' cancelled.
    ''' </summary>
    Public Table As String = ""
    Dim Tables As New List(Of String)

    Private Sub AddTable_Load(sender As Object, e As EventArgs) Handles Me.Load
        ApplyFilterStyle()
        ApplyLayout()
        Tables = AppConnections.TableList(AppConnections.SelectedConnection)
        AddItems("")
    End Sub

    Private Sub AddTable_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ApplyLayout()
    End Sub

    ''' <summary>
    ''' Scales a size given at 96 DPI to the form's DPI; at 144 DPI a value of 12 becomes 18. The
    ''' scale stays 1 when DeviceDpi reports zero or less, and the result is never below 1.
    ''' </summary>
    Private Function DpiPx(value As Integer) As Integer
        Dim scale As Double = 1
        If Net48.DeviceDpi(Me) > 0 Then scale = Net48.DeviceDpi(Me) / 96.0
        Return Math.Max(1, CInt(value * scale))
    End Function

    Private Sub ApplyFilterStyle()
        TxtFilter.Properties.NullValuePrompt = "Filter tables"
        TxtFilter.Properties.NullValuePromptShowForEmptyValue = True
        TxtFilter.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        ' Any failure while loading the filter icon is swallowed, so the box still works without
        ' an image.
        Try
            If VDMMain.SVGCollection IsNot Nothing Then
                TxtFilter.Properties.ContextImageOptions.SvgImage = VDMMain.SVGCollection("Filter")
                TxtFilter.Properties.ContextImageOptions.SvgImageSize = New Size(12, 12)
            End If
        Catch
        End Try
    End Sub

    Private Sub ApplyLayout()
        ' Resize can fire before the designer controls exist, so layout is skipped until all three
        ' are present.
        If TxtFilter Is Nothing OrElse lstTables Is Nothing OrElse btnAddTable Is Nothing Then Exit Sub

        Dim margin As Integer = DpiPx(12)
        Dim gap As Integer = DpiPx(8)
        Dim filterHeight As Integer = Math.Max(DpiPx(22), TextRenderer.MeasureText("Filter tables", Me.Font).Height + DpiPx(6))

        SuspendLayout()
        Try
            TxtFilter.Location = New Point(margin, margin)
            TxtFilter.Size = New Size(Math.Max(1, Me.ClientSize.Width - (margin * 2)), filterHeight)

            btnAddTable.Height = Math.Max(DpiPx(23), btnAddTable.Height)
            ' The button is pinned to the bottom margin but never placed above the filter plus
            ' gap, so on a very short form it stays below the filter.
            btnAddTable.Location = New Point(margin, Math.Max(TxtFilter.Bottom + gap, Me.ClientSize.Height - margin - btnAddTable.Height))
            btnAddTable.Width = Math.Max(1, Me.ClientSize.Width - (margin * 2))

            lstTables.Location = New Point(margin, TxtFilter.Bottom + gap)
            ' The list fills whatever height is left between filter and button; the minimum of 1
            ' keeps the size from going zero or negative.
            lstTables.Size = New Size(Math.Max(1, Me.ClientSize.Width - (margin * 2)), Math.Max(1, btnAddTable.Top - lstTables.Top - gap))
        Finally
            ResumeLayout(False)
        End Try
    End Sub

    Private Sub AddItems(Filter As String)
        lstTables.Items.Clear()
        ' An empty filter shows every table. Otherwise both sides are upper-cased because Contains
        ' ignores Option Compare Text, so "ord" matches "Orders".
        If Filter = "" Then
            For i As Integer = 0 To Tables.Count - 1
                lstTables.Items.Add(Tables(i))
            Next
        Else
            For i As Integer = 0 To Tables.Count - 1
                If Tables(i).ToUpper.Contains(Filter.ToUpper) Then lstTables.Items.Add(Tables(i))
            Next
        End If
    End Sub

    Private Sub btnAddTable_Click(sender As Object, e As EventArgs) Handles btnAddTable.Click
        AddSelectedTable()
    End Sub

    Private Sub lstTables_DoubleClick(sender As Object, e As EventArgs) Handles lstTables.DoubleClick
        AddSelectedTable()
    End Sub

    Private Sub AddSelectedTable()
        If lstTables.SelectedItem Is Nothing Then Exit Sub
        Table = lstTables.SelectedItem.ToString()
        Me.Close()
    End Sub

    Private Sub TxtFilter_EditValueChanged(sender As Object, e As EventArgs) Handles TxtFilter.EditValueChanged
        Try
            ' EditValue is an Object; any exception from converting it or refilling the list is
            ' swallowed, leaving the list as it was last filled.
            AddItems(TxtFilter.EditValue)
        Catch ex As Exception
        End Try
    End Sub
End Class
