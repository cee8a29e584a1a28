' Shows the assigned report in the property grid and builds a two-level tree of its fields.
' Top-level nodes are the distinct connection names used by the fields, and each field node sits
' under the node for its connection, with an icon chosen from its data type. Fields with a blank
' connection are placed under the app's selected connection.
Option Compare Text

Imports DevExpress.XtraPivotGrid
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Public Class ViewProperties
    ''' <summary>
    ''' Must be assigned before the form loads, because Load uses it at once; if it is Nothing, the
    ''' catch's message box appears instead.
    ''' </summary>
    Public Report As ViewInfo
    Dim LargestValue As Size


    Private Sub ViewProperties_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try
            PropertyGridView.SelectedObject = Report

            Dim node As TreeListNode = Nothing
            ' Collects distinct, non-blank connection names in first-seen order; for example,
            ' fields on A, "", A and B give A then B.
            Dim tables As New List(Of String)
            For x As Integer = 0 To Report.ReportFields.Count - 1
                If tables.Contains(Report.ReportFields(x).Connection) = False AndAlso Report.ReportFields(x).Connection <> "" Then
                    tables.Add(Report.ReportFields(x).Connection)
                End If
            Next

            ' Ensures a parent exists for blank-connection fields, which fall back to this same
            ' name further down.
            If tables.Count = 0 Then tables.Add(GlobalVars.AppConnections.SelectedConnection)

            For Each t As String In tables
                With tvFiles
                    .BeginUpdate()
                    Try
                    ' The parent passed here is always Nothing, so each connection becomes a
                    ' top-level node.
                    Dim parentNode As TreeListNode = tvFiles.AppendNode(New Object() {t}, node)
                    parentNode.ImageIndex = 37
                    parentNode.SelectImageIndex = 37
                    Finally
                        .EndUpdate()
                    End Try
                End With
            Next

            ' Create child nodes
            For x As Integer = 0 To Report.ReportFields.Count - 1
                Dim tbl As String = Report.ReportFields(x).Connection
                ' always use a default table name if the table doesnt exist
                If tbl = "" Then tbl = GlobalVars.AppConnections.SelectedConnection

                ' Finds the parent by matching the "Tables" column value against the connection
                ' names appended above.
                Dim TableNode As TreeListNode = tvFiles.FindNodeByFieldValue("Tables", tbl)
                With tvFiles
                    .BeginUpdate()
                    Try
                    Dim fieldNode As TreeListNode = tvFiles.AppendNode(New Object() {Report.ReportFields(x).Value}, TableNode)
                    Dim fieldTable = GlobalVars.ReturnVDMTable(Report.ReportFields(x).DBTable, Report)
                    Dim y As VDMField = GlobalVars.ReturnVDMField(fieldTable, Report.ReportFields(x).Field)
                    ' A field not found in its table gets image 1; otherwise its DataTypeIndex
                    ' selects the icon.
                    If y Is Nothing Then
                        fieldNode.ImageIndex = 1
                        fieldNode.SelectImageIndex = 1
                    Else
                        fieldNode.ImageIndex = CInt(y.DataTypeIndex)
                        fieldNode.SelectImageIndex = CInt(y.DataTypeIndex)
                    End If
                    Finally
                        .EndUpdate()
                    End Try
                End With
            Next
            tvFiles.ExpandAll()

        Catch ex As Exception
            ' An error stops the remaining tree building, and any nodes already added stay in the
            ' tree.
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
