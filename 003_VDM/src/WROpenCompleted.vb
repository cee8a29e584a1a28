''' <summary>
''' Lists the completed web reports of the user and returns the one picked in SelectedReport and
''' SelectedStorageID; SelectedReport is "" when the dialog is closed without a choice.
''' </summary>
Public Class WROpenCompleted
    Inherits WRReportPicker

    Public Property SelectedReport As String = ""
    Public Property SelectedStorageID As String = ""

    Public Sub New()
        MyBase.New("Open Completed Report", "completed reports")
    End Sub

    Protected Overrides Function ReadReports(connection As ConnectionSchema) As TableResult
        Return WRServices.WRViewCompletedReports(connection)
    End Function

    Protected Overrides Sub Pick(row As DataGridViewRow)
        SelectedReport = CellText(row, {"ViewID", "ReportID", "ID"}, 0)
        SelectedStorageID = CellText(row, {"StorageID", "Storage"}, -1)
    End Sub
End Class
