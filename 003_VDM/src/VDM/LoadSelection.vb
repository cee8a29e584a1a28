' Dialog for choosing connections: a caller may preset Connections, show the form, then read
' Loaded and Connections once it closes. Load lists the names from ClientCheck.IniConnections and
' checks those found in Connections; the button collects the checked entries.
Namespace VDM
Public Class LoadSelection
    Public Connections As New List(Of String)

    Sub New()
        InitializeComponent()
    End Sub
    Public Loaded As Boolean = False
    Private Sub btnOpenConnection_Click(sender As Object, e As EventArgs) Handles btnOpenConnection.Click
        Try
            For I = 0 To LstConnections.CheckedItems.Count - 1
                Connections.Add(LstConnections.CheckedItems(I).ToString)
            Next
            Loaded = True
            Close()
        Catch : End Try
    End Sub

    Private Sub LoadSelection_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Ini = ClientCheck.IniConnections()

        For I = 0 To Ini.Count - 1
            LstConnections.Items.Add(Ini(I))
        Next

        For I = 0 To LstConnections.Items.Count - 1
            If Connections.Contains(CStr(CType(LstConnections.Items(I), DevExpress.XtraEditors.Controls.ListBoxItem).Value)) Then
                LstConnections.Items(I).CheckState = CheckState.Checked
            End If
        Next

        ' Cleared after pre-checking so the result holds only entries checked when the button is
        ' pressed.
        Connections = New List(Of String)
    End Sub
End Class
End Namespace
