''' <summary>
''' Lists the completed web reports of the user and returns the one picked in SelectedReport and
''' SelectedStorageID; SelectedReport is "" when the dialog is closed without a choice.
''' </summary>
Public Class WROpenCompleted
    Inherits DevExpress.XtraEditors.XtraForm

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly btnOpen As New Button With {.Text = "Open", .Dock = DockStyle.Bottom}

    Public Property SelectedReport As String = ""
    Public Property SelectedStorageID As String = ""

    Public Sub New()
        Text = "Open Completed Report"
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
            grid.DataSource = QuaneVoTableReader.Read(WRServices.WRViewCompletedReports(connection))
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(Me, "Error reading completed reports. " & ex.Message, "Open Completed Report")
        End Try
    End Sub

    Private Sub PickCurrent()
        Dim row = grid.CurrentRow
        If row Is Nothing OrElse grid.Columns.Count = 0 Then Return
        SelectedReport = Convert.ToString(row.Cells(WRGridColumn.Find(grid, {"ViewID", "ReportID", "ID"}, 0)).Value)
        Dim storageIndex = WRGridColumn.Find(grid, {"StorageID", "Storage"}, -1)
        SelectedStorageID = If(storageIndex < 0, "", Convert.ToString(row.Cells(storageIndex).Value))
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
