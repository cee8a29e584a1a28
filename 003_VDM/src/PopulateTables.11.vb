' Fetches filter metadata from a web service and turns it into rows of a DataTable, then builds
' tree nodes from such a table. DeepSeeDimensions posts to the server, decodes the JSON reply and
' returns a five-column table. CreateDeepSeeNodes reads those columns by position (0 name, 1
' schema, 2 value, 3 type, 4 caption) and hands each row to SmartFilteringProcessing. Option
' Compare Text makes the plain string comparisons here case-insensitive.
Option Compare Text

Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraTreeList
Imports System.IO
Imports DevExpress.XtraTreeList.Columns
Imports System.ComponentModel
Imports System.Net
Imports Newtonsoft.Json
Imports NAudio.Wave

Partial Module PopulateTables
    ''' <summary>
    ''' The URL is the connection's Server string followed by "Info/Filters/" and Name, so Server
    ''' must end with a slash.
    ''' </summary>
    Private Function DeepSeeDimensions(ByVal Table As DataTable, ByVal Con As ConnectionSchema, ByVal Name As String) As DataTable
        Dim req As WebRequest = WebRequest.Create(Con.DConnection.Server + "Info/Filters/" + Name)
        ' Prepare the POST data
        req.Method = "POST"
        ' Basic authentication: the header carries the Base64 of the ASCII text "user:password".
        req.Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(Con.DConnection.UserName + ":" + Con.DConnection.Password)))
        Dim postData As String = "This is a test that posts this string to a Web server."
        ' Create a byte array of the data to be sent.
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
        ' Set the ContentType property of the WebRequest.
        req.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength is the UTF-8 byte count, and it is set before GetRequestStream opens the
        ' body.
        req.ContentLength = byteArray.Length
        ' Get request stream.
        ' The Using blocks close the streams and the response, also when a read fails.
        Using dataStream As Stream = req.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using
        Dim responseData As String
        ' The whole response body is read into one string before any parsing starts.
        Using response As WebResponse = req.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            responseData = reader.ReadToEnd()
        End Using
        Dim dims As SeeDimensions.Dimensions = JsonConvert.DeserializeObject(Of SeeDimensions.Dimensions)(responseData)
        ' The incoming Table argument is discarded, and a new table is always built and returned.
        Table = New DataTable
        Table.Columns.Add("TABLENAME")
        Table.Columns.Add("TABLESCHEMA")
        Table.Columns.Add("COLUMNNAME")
        Table.Columns.Add("DATATYPE")
        Table.Columns.Add("DESCRIPTION")
        For i As Integer = 0 To dims.Result.Filters.Count - 1
            ' Filters with an empty caption are skipped and produce no row.
            If dims.Result.Filters(i).caption <> "" Then
                Dim newrow As DataRow = Table.NewRow
                ' The schema is the text before the first dot with its brackets removed. For
                ' example, "[Sales].[Region]" splits into "[Sales]", which becomes "Sales". A
                ' value with no dot is used whole.
                Dim tablename As String = Split(dims.Result.Filters(i).value, ".", -1, CompareMethod.Text)(0).Replace("[", "")
                tablename = tablename.Replace("]", "")
                newrow(0) = Name
                newrow(1) = tablename
                newrow(2) = dims.Result.Filters(i).value
                newrow(3) = dims.Result.Filters(i).type
                newrow(4) = dims.Result.Filters(i).caption
                Table.Rows.Add(newrow)
            End If
        Next
        Return Table
    End Function

    ''' <summary>
    ''' Depends on the column positions written by DeepSeeDimensions.
    ''' </summary>
    Private Sub CreateDeepSeeNodes(ByVal schemaTable As DataTable, ByVal CSchema As String, ByVal SCSBefore As String, ByVal SCSAfter As String, ByVal ParentNode As TreeListNode, ByVal Type As String)
        'Procedure for creating node from deep see webservice
        Dim customView As New DataView(schemaTable)
        ' Sorting by the full value column makes the nodes get created in ascending order of that
        ' value.
        customView.Sort = "COLUMNNAME" & " ASC"
        Dim CParentsToAdd As New List(Of String)
        Dim HasHier As New List(Of String)
        ' ToTable copies the rows in the view's sorted order, so the loop below follows that
        ' order.
        schemaTable = customView.ToTable()
        For Each row In schemaTable.Rows
            ' A row with a null schema only yields a node when Type is "Measures". Rows of any
            ' other type are ignored.
            If row.Item(1) Is DBNull.Value Then
                Dim HierHasParent = False
                Dim AddThisHierNode = False
                ' The flags are set by exact list matches on the value column.
                If CParentsToAdd.Contains(row.Item(2).ToString()) Then
                    HierHasParent = True
                End If
                If HasHier.Contains(row.Item(2).ToString()) Then
                    AddThisHierNode = True
                End If
                If Type = "Measures" Then
                    SmartFilteringProcessing.CreateDeepSeeNode(CStr(row.Item(4)), SCSBefore, SCSAfter, ParentNode, CStr(row.Item(3)), HierHasParent, AddThisHierNode, Type, CStr(row.Item(2)), CStr(row.Item(0)), 0)
                End If
            Else
                Dim HierHasParent = False
                Dim AddThisHierNode = False
                If CParentsToAdd.Contains(row.Item(2).ToString()) Then
                    HierHasParent = True
                End If
                If HasHier.Contains(row.Item(2).ToString()) Then
                    AddThisHierNode = True
                End If
                ' Under Option Compare Text this match ignores case, so "sales" matches "Sales".
                If row.Item(1) = CSchema Then
                    If Type = "Measures" Then
                        SmartFilteringProcessing.CreateDeepSeeNode(CStr(row.Item(4)), SCSBefore, SCSAfter, ParentNode, CStr(row.Item(3)), HierHasParent, AddThisHierNode, Type, CStr(row.Item(2)), CStr(row.Item(0)), 0)
                    Else
                        ' Non-measure rows also pass the schema to the dimensions variant.
                        SmartFilteringProcessing.CreateDeepSeeNodeDimensions(CStr(row.Item(4)), SCSBefore, SCSAfter, ParentNode, CStr(row.Item(3)), HierHasParent, AddThisHierNode, Type, CStr(row.Item(1)), CStr(row.Item(2)), CStr(row.Item(0)), 0)
                    End If
                ElseIf CSchema = "" Then
                    If Type = "Measures" Then
                        SmartFilteringProcessing.CreateDeepSeeNode(CStr(row.Item(4)), SCSBefore, SCSAfter, ParentNode, CStr(row.Item(3)), HierHasParent, AddThisHierNode, Type, CStr(row.Item(2)), CStr(row.Item(0)), 0)
                    Else
                        SmartFilteringProcessing.CreateDeepSeeNodeDimensions(CStr(row.Item(4)), SCSBefore, SCSAfter, ParentNode, CStr(row.Item(3)), HierHasParent, AddThisHierNode, Type, CStr(row.Item(1)), CStr(row.Item(2)), CStr(row.Item(0)), 0)
                    End If
                End If
            End If

        Next

    End Sub

End Module
