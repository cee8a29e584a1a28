''' <summary>
''' Lists the web reports of the selected QuaneVo connection and returns the one picked
''' (double-click or Open) in SelectedReport; "" when the dialog is closed without a choice.
''' </summary>
Public Class WROpen
    Inherits WRReportPicker

    Public Property SelectedReport As String = ""

    Public Sub New()
        MyBase.New("Open Web Report", "web reports")
    End Sub

    Protected Overrides Function ReadReports(connection As ConnectionSchema) As TableResult
        Return WRServices.WRViewReports(connection)
    End Function

    Protected Overrides Sub Pick(row As DataGridViewRow)
        SelectedReport = CellText(row, {"ViewName", "ReportName", "Name", "View"}, 0)
    End Sub
End Class

''' <summary>
''' A dialog that lists web reports read from the selected QuaneVo connection; a double-click or
''' Open picks the current row and closes it with OK.
''' </summary>
Public MustInherit Class WRReportPicker
    Inherits DevExpress.XtraEditors.XtraForm

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly btnOpen As New Button With {.Text = "Open", .Dock = DockStyle.Bottom}
    Private ReadOnly listName As String

    Protected Sub New(caption As String, listName As String)
        Text = caption
        Me.listName = listName
        Size = New Size(640, 420)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(grid)
        Controls.Add(btnOpen)
        AddHandler btnOpen.Click, Sub() PickCurrent()
        AddHandler grid.CellDoubleClick, Sub() PickCurrent()
    End Sub

    Protected MustOverride Function ReadReports(connection As ConnectionSchema) As TableResult
    Protected MustOverride Sub Pick(row As DataGridViewRow)

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            grid.DataSource = QuaneVoTableReader.Read(ReadReports(GlobalVars.AppConnections.ReturnConnection(GlobalVars.AppConnections.SelectedConnection)))
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(Me, "Error reading " & listName & ". " & ex.Message, Text)
        End Try
    End Sub

    Private Sub PickCurrent()
        Dim row = grid.CurrentRow
        If row Is Nothing OrElse grid.Columns.Count = 0 Then Return
        Pick(row)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>The text of the row's first column with one of the usual names, else of the fallback
    ''' column; "" when there is none (fallback -1).</summary>
    Protected Function CellText(row As DataGridViewRow, names As String(), fallback As Integer) As String
        Dim index = ColumnIndex(names, fallback)
        Return If(index < 0, "", Convert.ToString(row.Cells(index).Value))
    End Function

    Private Function ColumnIndex(names As String(), fallback As Integer) As Integer
        For Each columnName In names
            For Each column As DataGridViewColumn In grid.Columns
                If String.Equals(column.Name, columnName, StringComparison.OrdinalIgnoreCase) Then Return column.Index
            Next
        Next
        Return fallback
    End Function
End Class
