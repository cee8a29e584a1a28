' Sends the text typed on the form to a LUIS query endpoint, reads the JSON reply into a
' QueryResult kept in a shared field, and, when the top intent is AddRemoveFields, edits the
' report field list on VDMMain before closing the form. AddFields either removes list items that
' match FieldName entities, or adds tables and "Table.Field" items, using ReturnVDMTable and
' ReturnVDMField to look up each field's data type. Option Compare Text makes every = string
' comparison here case-insensitive, including intent and entity names, but String.Contains stays
' case-sensitive.
Option Compare Text

Imports DevExpress.XtraEditors.Controls
Imports System.Runtime.Serialization.Json

Public Class NoSQL

    Private Sub BtnSend_Click(sender As Object, e As EventArgs) Handles BtnSend.Click
        ' MakeRequestAsync is an Async Sub, so this call returns at its first Await and the rest
        ' runs later.
        MakeRequestAsync()
    End Sub

    Private Shared Async Sub MakeRequestAsync()
        Dim client As System.Net.Http.HttpClient

        client = New System.Net.Http.HttpClient()
        Dim input As String = NoSQL.TxtFields.Text
        ' The typed text is escaped and appended as the q parameter; if the text is Nothing, an
        ' empty query is sent.
        Dim uri As String = "https://westus.api.cognitive.microsoft.com/luis/v2.0/apps/YOUR_APP_ID?subscription-key=YOUR_SUBSCRIPTION_KEY&timezoneOffset=0&verbose=true&q=" & System.Uri.EscapeDataString(If(input, ""))
        ' Only request failures and cancellations, which include timeouts, are caught; each shows
        ' the message and returns before Result is used, so the form stays open.
        Try
            Using stream As System.IO.Stream = Await client.GetStreamAsync(uri)
                Dim SR As DataContractJsonSerializer
                SR = New DataContractJsonSerializer(GetType(QueryResult))
                ' Result is replaced only when a reply is read and parsed; the Finally block
                ' disposes the client on every path.
                Result = SR.ReadObject(stream)
            End Using
        Catch ex As System.Net.Http.HttpRequestException
            MessageBox.Show(ex.Message)
            Return
        Catch ex As System.Threading.Tasks.TaskCanceledException
            MessageBox.Show(ex.Message)
            Return
        Finally
            client.Dispose()
        End Try
        ' Under Option Compare Text "addremovefields" also matches; any other intent closes the
        ' form without changes.
        If Result.TopScoringIntent.Intent = "AddRemoveFields" Then
            AddFields()
        End If
        ' NoSQL is the form's default instance here, the same one whose TxtFields was read.
        NoSQL.Close()
    End Sub

    ''' <summary>
    ''' Shared so that the Shared methods can reach the last parsed reply; each successful request
    ''' overwrites it.
    ''' </summary>
    Private Shared Result As QueryResult

    Private Shared Sub AddFields()
        ' Entity order decides the mode: the last entity's type selects removal, and otherwise
        ' entity 0 is taken as the table.
        If Result.Entities.Count = 0 Then Exit Sub
        If Result.Entities(Result.Entities.Count - 1).Type = "Remove" Then
            ' Walking from the end keeps the indices of items not yet visited valid when one is
            ' removed.
            For i As Integer = VDMMain.lstReportFields.Items.Count - 1 To 0 Step -1
                Dim listitem As ImageListBoxItem

                listitem = VDMMain.lstReportFields.Items(i)
                ' An item is dropped when its value contains the first resolved value of any
                ' FieldName entity; for example "Orders.Total" is removed for "Total" and also for
                ' "Tot". Exit For stops at the first match because the item is already gone.
                For x As Integer = 0 To Result.Entities.Count - 1
                    If Not IsNothing(Result.Entities(x).Resolution) Then
                        If Result.Entities(x).Type = "FieldName" Then
                            If listitem.Value.ToString.Contains(Result.Entities(x).Resolution.Values(0)) Then
                                VDMMain.lstReportFields.Items.Remove(listitem)
                                Exit For
                            End If
                        End If
                    End If
                Next
            Next
        Else
            ' Entity 0's first resolved value becomes the table name for every added field; if it
            ' has no resolution, nothing is added.
            If IsNothing(Result.Entities(0).Resolution) Then Exit Sub
            Dim TableName As String = Result.Entities(0).Resolution.Values(0)
            ' Tables named by TableName entities are added first; the field loop then finds tables
            ' through GlobalVars.RunInfo.View.ReportTables.
            For i As Integer = 0 To Result.Entities.Count - 1
                If Result.Entities(i).Type = "TableName" AndAlso Not IsNothing(Result.Entities(i).Resolution) Then
                    VDMMain.AddReportTable(Result.Entities(i).Resolution.Values(0))
                End If
            Next
            For x As Integer = 0 To Result.Entities.Count - 1
                If Not IsNothing(Result.Entities(x).Resolution) Then
                    ' Skips the table name itself and the "Add" value; for example, resolved
                    ' values "Orders", "Add" and "Total" produce one item, "Orders.Total".
                    If Not Result.Entities(x).Resolution.Values(0) = TableName Then
                        If Not Result.Entities(x).Resolution.Values(0) = "Add" Then
                            Dim Listitem As New ImageListBoxItem
                            Listitem.Value = TableName & "." & Result.Entities(x).Resolution.Values(0)
                            Dim Field As VDMField = ReturnVDMField(ReturnVDMTable(TableName), Result.Entities(x).Resolution.Values(0))
                            ' An item is added only when the field exists in the table, so its
                            ' DataTypeIndex can set the icon.
                            If Field IsNot Nothing Then
                                Listitem.ImageIndex = Field.DataTypeIndex
                                VDMMain.lstReportFields.Items.Add(Listitem)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the first field of Table whose FieldName equals FieldName, case-insensitively, or
    ''' Nothing when Table, its Fields or a match is missing.
    ''' </summary>
    Private Shared Function ReturnVDMField(ByVal Table As VDMTable, ByVal FieldName As String) As VDMField
        ReturnVDMField = Nothing
        If Table IsNot Nothing Then
            If Table.Fields IsNot Nothing Then
                For i As Integer = 0 To Table.Fields.Count - 1
                    If Table.Fields(i).FieldName = FieldName Then
                        Return Table.Fields(i)
                    End If
                Next
            End If
        End If
        ReturnVDMField = Nothing
    End Function

    ''' <summary>
    ''' Searches the current view's report tables by name, case-insensitively, and returns the first
    ''' match or Nothing.
    ''' </summary>
    Private Shared Function ReturnVDMTable(ByVal TableName As String) As VDMTable
        ReturnVDMTable = Nothing
        For i = 0 To GlobalVars.RunInfo.View.ReportTables.Count - 1
            If GlobalVars.RunInfo.View.ReportTables(i).TableName = TableName Then
                Return GlobalVars.RunInfo.View.ReportTables(i)
            End If
        Next
        Return Nothing
    End Function

End Class
