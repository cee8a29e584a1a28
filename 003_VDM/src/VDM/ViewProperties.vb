' Shows the report object in a property grid and builds a two-level tree: root nodes for the
' distinct non-empty connections used by the report's fields, and under each root a node per field
' value with a data-type icon. Field nodes find their parent by searching the "Connection" column
' for the field's connection text, so all roots are appended before any field node.
Option Compare Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList.Nodes

Namespace VDM
Public Class ViewProperties
  ''' <summary>
  ''' Must be assigned before the form loads, since the Load handler reads its fields.
  ''' </summary>
  Public Report As ViewInfo
  Dim Layout As Size
  '--------------------------------------------------------------------------------
  Private Sub ViewProperties_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    ' Any exception ends loading with a message, leaving whatever nodes were already added.
    Try

      '---------------------------------------- ITEMS PROPERTIES GRID
      Me.PropertyGridView.SelectedObject = Me.Report
      '---------------------------------------- POPULATE TV WITH DBCONNECTIONS
      Dim ParentNode As TreeListNode = Nothing
      Dim connections As New List(Of String)
      ' Keeps the order of first appearance, for example connections "A", "", "A", "B" give roots
      ' A and B.
      For idx As Integer = 0 To Me.Report.ReportFields.Count - 1
        If Not connections.Contains(Me.Report.ReportFields(idx).Connection) AndAlso Me.Report.ReportFields(idx).Connection <> "" Then
          connections.Add(Me.Report.ReportFields(idx).Connection)
        End If
      Next
      ' With no named connection, the selected connection becomes the only root, matching the
      ' substitution made for empty connections below.
      If connections.Count = 0 Then connections.Add(Connection.Info.SelectedConnection)
      For Each s As String In connections
        With Me.tvFiles
          .BeginUpdate()
          Try
          Dim n As TreeListNode = Me.tvFiles.AppendNode(New Object() {s}, ParentNode)
          n.ImageIndex = 37
          n.SelectImageIndex = 37
          Finally
            .EndUpdate()
          End Try
        End With
      Next
      For i As Integer = 0 To Me.Report.ReportFields.Count - 1
        Dim ActConn As String = Me.Report.ReportFields(i).Connection
        If ActConn = "" Then ActConn = Connection.Info.SelectedConnection
        ' Finds the root node whose "Connection" value equals this field's connection.
        Dim ConnectionNode As TreeListNode = Me.tvFiles.FindNodeByFieldValue("Connection", ActConn)
        With Me.tvFiles
          .BeginUpdate()
          Try
          Dim n As TreeListNode = Me.tvFiles.AppendNode(New Object() {Me.Report.ReportFields(i).Value}, ConnectionNode)
          ' Resolves the table by name, then the field within it; when nothing is found, icon
          ' index 1 replaces the data type's index.
          Dim [oF] As VDMField = DBM.FieldByName(DBM.TableByName(Me.Report.ReportFields(i).DBTable(), Me.Report), Me.Report.ReportFields(i).Field)
          If [oF] Is Nothing Then
            n.ImageIndex = 1
            n.SelectImageIndex = 1
          Else
            n.ImageIndex = [oF].DataTypeIndex
            n.SelectImageIndex = [oF].DataTypeIndex
          End If
          Finally
            .EndUpdate()
          End Try
        End With
      Next

      ' Expands every level so all field nodes are visible under their connection.
      Me.tvFiles.ExpandAll()
      '----------------------------------------
    Catch ex As Exception
      XtraMessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Try
  End Sub
End Class
End Namespace
