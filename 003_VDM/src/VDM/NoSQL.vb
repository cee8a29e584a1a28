' Sends the text typed on the form to a remote language-understanding service, reads the JSON
' reply into QueryResult, Intent, Entity and Values, and, when the top intent is "SE.List", edits
' the main form's report field list. The reply is kept in the shared field QR, so Send must fill
' it before ApplyListQuery and its lookup helpers read it. The entities either remove listed
' fields whose text contains a delimiter value or add table->field items for fields found in the
' first entity's table. With Option Compare Text, every = string comparison here ignores case.
Option Compare Text
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Windows.Forms.DataVisualization.Charting

Namespace VDM
Public Class NoSQL
    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        Send()
    End Sub
    Private Shared QR As QueryResult

    ''' <summary>
    ''' Async Sub, so the click handler returns before the reply arrives; the form closes only after
    ''' the reply is processed.
    ''' </summary>
    Private Shared Async Sub Send()
        Using HC As New Net.Http.HttpClient
            Dim J = My.Forms.NoSQL.TxtFields.Text
            Dim FinalQuery As String = "https://westus.api.cognitive.microsoft.com/luis/v2.0/apps/YOUR_APP_ID?subscription-key=YOUR_SUBSCRIPTION_KEY&q=" & Uri.EscapeDataString(J)
            Using MS As IO.Stream = Await HC.GetStreamAsync(FinalQuery)
                Dim DCs As New DataContractJsonSerializer(GetType(QueryResult))
                QR = DCs.ReadObject(MS)
            End Using
        End Using
        ' Any other intent leaves the lists untouched, but the form still closes.
        Select Case QR.TopScoringIntent.q
            Case "SE.List"
                ApplyListQuery()
        End Select
        My.Forms.NoSQL.Close()
    End Sub

    Private Shared Sub ApplyListQuery()
        ' The last entity's type decides between removing fields and adding them; a response with
        ' no entities changes nothing.
        If QR.Entities.Count = 0 Then Return
        If QR.Entities(QR.Entities.Count - 1).Type = "DB.Reports" Then
            ' Counts down so that removing an item does not shift the indices still to be visited.
            For J1 = VDMMain.lstReportFields.Items.Count - 1 To 0 Step -1
                Dim I = VDMMain.lstReportFields.Items(J1)
                For J2 = 0 To QR.Entities.Count - 1
                    If QR.Entities(J2).Resolution Is Nothing Then Continue For
                    If QR.Entities(J2).Type = "F.Delimiter" Then
                        ' String.Contains is an ordinal, case-sensitive match, unlike the =
                        ' comparisons.
                        If I.Value.ToString.Contains(QR.Entities(J2).Resolution.s(0)) Then
                            VDMMain.lstReportFields.Items.Remove(I)
                            ' Stops checking further delimiters once this item is gone, so it is
                            ' not removed twice.
                            Exit For
                        End If
                    End If
                Next
            Next
        Else

            If QR.Entities(0).Resolution Is Nothing Then Return
            ' The first entity's first resolved value is taken as the table that every added field
            ' belongs to.
            Dim PrimaryTable As String = QR.Entities(0).Resolution.s(0)
            ' Every DB.Fields entity is handled in this first pass, before any field is looked up
            ' in PrimaryTable.
            For S = 0 To QR.Entities.Count - 1
                If QR.Entities(S).Type = "DB.Fields" AndAlso QR.Entities(S).Resolution IsNot Nothing Then
                    VDMMain.AddReportTable(QR.Entities(S).Resolution.s(0))
                End If
            Next
            For J = 0 To QR.Entities.Count - 1
                If QR.Entities(J).Resolution Is Nothing Then Continue For
                ' Example: resolved values "Orders", "&&", "Total" with Orders as primary give one
                ' item, "Orders->Total".
                If Not QR.Entities(J).Resolution.s(0) = PrimaryTable AndAlso Not QR.Entities(J).Resolution.s(0) = "&&" Then
                    Dim FoundField As VDMField = GetVDMField(GetVDMTable(PrimaryTable), QR.Entities(J).Resolution.s(0))
                    ' Skipped when the table is not in ReportTables or has no field of that name.
                    If FoundField Is Nothing Then Continue For
                    Dim VDMFieldItem As ImageListBoxItem = New ImageListBoxItem With {.Value = PrimaryTable & "->" & QR.Entities(J).Resolution.s(0), .ImageIndex = FoundField.DataTypeIndex}
                    My.Forms.VDMMain.lstReportFields.Items.Add(VDMFieldItem)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Linear search returning the first field whose name matches, or Nothing when the table, its
    ''' field list or a match is missing.
    ''' </summary>
    Private Shared Function GetVDMField(VDMT As VDMTable, VDMF As String) As VDMField
        If VDMT Is Nothing = False Then
            If VDMT.Fields Is Nothing = False Then
                For J = 0 To VDMT.Fields.Count - 1
                    If VDMT.Fields(J).FieldName = VDMF Then
                        Return VDMT.Fields(J)
                    End If
                Next
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first report table with that name, or Nothing.
    ''' </summary>
    Private Shared Function GetVDMTable(VDMT As String) As VDMTable
        For J = 0 To MainAdapter.View.ReportTables.Count - 1
            If MainAdapter.View.ReportTables(J).TableName = VDMT Then
                Return MainAdapter.View.ReportTables(J)
            End If
        Next
        Return Nothing
    End Function
End Class
''' <summary>
''' Filled by DataContractJsonSerializer, which matches JSON member names to property names; members
''' with no matching key stay Nothing.
''' </summary>
Public Class QueryResult
    Public Property Query As String
    Public Property TopScoringIntent As Intent
    Public Property Intents As List(Of Intent)
    Public Property Entities As List(Of Entity)
End Class

Public Class Intent
    Public Property q As String
    Public Property Score As String
End Class

Public Class Entity
    Public Property r As String
    Public Property Type As String
    Public Property Startindex As Integer
    ''' <summary>
    ''' May be Nothing; ApplyListQuery skips such entities.
    ''' </summary>
    Public Property Resolution As Values
End Class
Public Class Values
    ''' <summary>
    ''' Only the first value, s(0), is ever read.
    ''' </summary>
    Public Property s As List(Of String)
End Class
End Namespace
