' Asks a server for the filters of a named cube and turns them into tree nodes. DeepSeeDimensions
' sends an authenticated POST, reads the JSON reply and builds a five-column table with one row
' per filter. CreateDeepSeeNodes then sorts that table by column name and gives each row to
' SmartFilteringProcessing under ParentNode, choosing the node builder by Type and schema. Option
' Compare Text makes every string comparison here case-insensitive, including the checks for
' "Measures" and for a schema match.
Option Compare Text

Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Partial Module PopulateTables


#Region "See Dimensions"

    Private Function DeepSeeDimensions(Table As DataTable, Con As ConnectionSchema, Name As String) As DataTable
        ' The server address is joined straight onto "Info/Filters/" and Name with no separator
        ' added, so Server must already end with a slash.
        Dim request As WebRequest = WebRequest.Create(Con.DConnection.Server & "Info/Filters/" & Name)
        request.Method = "POST"

        ' Basic authentication sends "user:password" encoded as ASCII and then as Base64; any
        ' non-ASCII character in the credentials becomes '?' before encoding.
        request.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Con.DConnection.UserName & ":" & Con.DConnection.Password)))

        Dim postData As String = "This is a test that posts this string to a Web server."

        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)

        request.ContentType = "application/x-www-form-urlencoded"

        ' The content length is the UTF-8 byte count, which is the exact number of bytes written
        ' to the request stream below.
        request.ContentLength = byteArray.Length

        ' The Using blocks close the streams and the response, also when a read fails.
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using
        Dim responseFromServer As String
        Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            responseFromServer = reader.ReadToEnd()
        End Using

        ' If the reply has no Result or no Filters, the loop below throws a
        ' NullReferenceException.
        Dim Dimensions As SeeDimensions.Dimensions = JsonConvert.DeserializeObject(Of SeeDimensions.Dimensions)(responseFromServer)
        ' A new table replaces the argument, so the caller's table is left unchanged and only the
        ' returned table holds the rows.
        Table = New System.Data.DataTable()

        Table.Columns.Add("TABLENAME")
        Table.Columns.Add("TABLESCHEMA")
        Table.Columns.Add("COLUMNNAME")
        Table.Columns.Add("DATATYPE")
        Table.Columns.Add("DESCRIPTION")
        For i = 0 To Dimensions.Result.Filters.Count - 1
            ' Filters whose caption is empty or Nothing are skipped, because VB treats Nothing as
            ' equal to "".
            If Dimensions.Result.Filters(i).caption <> "" Then
                Dim Rowitem As DataRow = Table.NewRow()
                ' The schema is the first dotted part with its brackets removed, so
                ' "[Product].[Category]" gives "Product".
                Dim TableSchema = Split(Dimensions.Result.Filters(i).value, ".")(0).Replace("[", "")
                TableSchema = TableSchema.Replace("]", "")
                Rowitem.Item(0) = Name
                Rowitem.Item(1) = TableSchema
                Rowitem.Item(2) = Dimensions.Result.Filters(i).value
                Rowitem.Item(3) = Dimensions.Result.Filters(i).type
                Rowitem.Item(4) = Dimensions.Result.Filters(i).caption
                Table.Rows.Add(Rowitem)
            End If
        Next

        Return Table
    End Function

    Private Sub CreateDeepSeeNodes(ByVal schemaTable As System.Data.DataTable, ByVal CSchema As String, ByVal SCSBefore As String, ByVal SCSAfter As String, ByVal ParentNode As DevExpress.XtraTreeList.Nodes.TreeListNode, Type As String)

        ' Sorting the view and copying it back with ToTable means nodes are created in COLUMNNAME
        ' order.
        Dim dv As New DataView(schemaTable)
        dv.Sort = "COLUMNNAME ASC"
        Dim ItemsAddedTable As List(Of String) = New List(Of String)
        Dim ItemsAddedColumn As List(Of String) = New List(Of String)

        schemaTable = dv.ToTable
        For Each row In schemaTable.Rows
            ' A row with no schema makes a node only when Type is "Measures"; it is ignored for
            ' any other Type.
            If row(1) Is DBNull.Value Then
                Dim Child As Boolean = False
                Dim Wild As Boolean = False

                If ItemsAddedTable.Contains(row(2).ToString) Then
                    Child = True
                End If

                If ItemsAddedColumn.Contains(row(2).ToString) Then
                    Wild = True
                End If

                If Type = "Measures" Then
                    SmartFilteringProcessing.CreateDeepSeeNode(row(4), SCSBefore, SCSAfter, ParentNode, row(3), Child, Wild, Type, row(2), row(0), 0)
                End If


            Else
                Dim Child As Boolean = False
                Dim Wild As Boolean = False

                If ItemsAddedTable.Contains(row(2).ToString) Then
                    Child = True
                End If

                If ItemsAddedColumn.Contains(row(2).ToString) Then
                    Wild = True
                End If

                ' Rows whose schema differs from a non-empty CSchema produce no node; an empty
                ' CSchema lets every row through.
                If row(1) = CSchema Then
                    If Type = "Measures" Then
                        SmartFilteringProcessing.CreateDeepSeeNode(row(4), SCSBefore, SCSAfter, ParentNode, row(3), Child, Wild, Type, row(2), row(0), 0)
                    Else
                        SmartFilteringProcessing.CreateDeepSeeNodeDimensions(row(4), SCSBefore, SCSAfter, ParentNode, row(3), Child, Wild, Type, row(1), row(2), row(0), 0)
                    End If

                ElseIf CSchema = "" Then
                    If Type = "Measures" Then
                        SmartFilteringProcessing.CreateDeepSeeNode(row(4), SCSBefore, SCSAfter, ParentNode, row(3), Child, Wild, Type, row(2), row(0), 0)
                    Else
                        SmartFilteringProcessing.CreateDeepSeeNodeDimensions(row(4), SCSBefore, SCSAfter, ParentNode, row(3), Child, Wild, Type, row(1), row(2), row(0), 0)
                    End If

                End If

            End If

        Next

    End Sub

#End Region


End Module
