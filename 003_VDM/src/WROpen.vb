''' <summary>
''' Lists the web reports of the selected QuaneVo connection and returns the one picked
''' (double-click or Open) in SelectedReport; "" when the dialog is closed without a choice.
''' </summary>
Public Class WROpen
    Inherits DevExpress.XtraEditors.XtraForm

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly btnOpen As New Button With {.Text = "Open", .Dock = DockStyle.Bottom}

    Public Property SelectedReport As String = ""

    Public Sub New()
        Text = "Open Web Report"
        Size = New Size(640, 420)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(grid)
        Controls.Add(btnOpen)
        AddHandler btnOpen.Click, Sub() PickCurrent()
        AddHandler grid.CellDoubleClick, Sub() PickCurrent()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            Dim connection = GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)
            grid.DataSource = QuaneVoTableReader.Read(WRServices.WRViewReports(connection))
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(Me, "Error reading web reports. " & ex.Message, "Open Web Report")
        End Try
    End Sub

    Private Sub PickCurrent()
        Dim row = grid.CurrentRow
        If row Is Nothing OrElse grid.Columns.Count = 0 Then Return
        SelectedReport = Convert.ToString(row.Cells(WRGridColumn.Find(grid, {"ViewName", "ReportName", "Name", "View"}, 0)).Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class

''' <summary>Finds a web report grid column by its usual names, else the fallback index.</summary>
Friend Module WRGridColumn
    Friend Function Find(grid As DataGridView, names As String(), fallback As Integer) As Integer
        For Each name In names
            For Each column As DataGridViewColumn In grid.Columns
                If String.Equals(column.Name, name, StringComparison.OrdinalIgnoreCase) Then Return column.Index
            Next
        Next
        Return fallback
    End Function
End Module
