' Loads the schema lists of one named connection: LoadTables finds its ConnectionSchema in
' m_Connections, then, by DConnection.Type, fills SchemaTables, SchemaViews and, in most branches
' when QuickLogon is False, SchemaColumns. Database drivers are read through GetSchema, SQL
' queries or an ADOX catalog. Web services are called over HTTP, and their JSON replies are turned
' into DataTables. Option Compare Text makes the name match and the Select Case on Type ignore
' case, so a Type of "oracle" still takes the Oracle branch. A failure ends the load and is
' logged, not thrown; tables set before it stay on the connection.
Option Compare Text

Imports System.Data.OleDb
Imports System.Data.Sql
Imports ADOX
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.Odbc
Imports Newtonsoft.Json
Imports DevExpress.XtraEditors
Imports DevExpress.Utils.Extensions
Imports System.Windows.Controls
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.DatePicker
Imports DevExpress.Pdf.Native.BouncyCastle.Utilities.Collections
Imports System.Text
Imports DevExpress.Data.Extensions
Imports CoreWCF.Primitives
Imports DevExpress.DataProcessing
Imports DevExpress.PivotGrid.QueryMode
Imports System.Data.Common
Imports Microsoft.Web.WebView2.WinForms
Imports System.Net
Imports System
Imports System.Data
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Collections.Specialized

Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Results are written into properties of the matched ConnectionSchema rather than returned.
    ''' Every connection is checked and the loop never exits early, so when two connections share a
    ''' name the last one in m_Connections is used.
    ''' </summary>
    Public Sub LoadTables(Name As String)
        ' This fresh object stays in use when no ConnectionName matches Name, and it is the object
        ' handed to the log if loading fails.
        Dim conTMP = New ConnectionSchema
        For Each connection As ConnectionSchema In m_Connections
            If connection.ConnectionName = Name Then
                conTMP = connection
            End If
        Next

        Try
            ' Type picks how the schema is read. A Type with no Case below falls through, and the
            ' connection's schema properties are left as they were.
            Select Case conTMP.DConnection.Type
                Case "InterSystems Caché"
                    ' A restriction of Nothing filters nothing, so every table, view and column
                    ' the login can see is returned. Columns, usually the largest list, is skipped
                    ' when QuickLogon is True.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If
                Case "MySQL"
                    ' With the data service connector, tables and views arrive as JSON text in
                    ' Result, which is deserialised straight into DataTables.
                    If conTMP.DConnection.UseDataServiceConnector = True Then
                        Dim ret = DataServiceLoadTables(conTMP, "Tables")
                        conTMP.SchemaTables = JsonConvert.DeserializeObject(Of DataTable)(ret.Result)
                        Dim ret2 = DataServiceLoadTables(conTMP, "Views")
                        conTMP.SchemaViews = JsonConvert.DeserializeObject(Of DataTable)(ret2.Result)
                    Else
                        conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    ' Columns are always read through Connection.GetSchema, even when the data
                    ' service connector supplied tables and views.
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "InterSystems IRIS"
                    ' Same choice between data service and driver as the MySQL branch.
                    If conTMP.DConnection.UseDataServiceConnector = True Then
                        Dim ret = DataServiceLoadTables(conTMP, "Tables")
                        conTMP.SchemaTables = JsonConvert.DeserializeObject(Of DataTable)(ret.Result)
                        Dim ret2 = DataServiceLoadTables(conTMP, "Views")
                        conTMP.SchemaViews = JsonConvert.DeserializeObject(Of DataTable)(ret2.Result)
                    Else
                        conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                ' WRServices.WRGetSchema serves all three lists for this type. Each reply carries
                ' a JSON table in Result and a ConnectionType, which ends up in
                ' DConnection.WRType.
                Case "QuaneVo"

                    ' Route Tables/Views via WRGetSchema
                    Dim tblRes = WRServices.WRGetSchema(conTMP, "Tables")
                    conTMP.SchemaTables = JsonConvert.DeserializeObject(Of DataTable)(tblRes.Result)

                    ' Prefer ConnectionType from the Tables response
                    Dim wrType As String = (If(tblRes.ConnectionType, "")).Trim()

                    Dim viewRes = WRServices.WRGetSchema(conTMP, "Views")
                    ' When the service returns no Result for views, SchemaViews keeps whatever it
                    ' held before.
                    If viewRes.Result IsNot Nothing Then
                        conTMP.SchemaViews = JsonConvert.DeserializeObject(Of DataTable)(viewRes.Result)
                    End If

                    ' If the Tables response didn't provide ConnectionType, fall back to Views
                    If String.IsNullOrWhiteSpace(wrType) AndAlso viewRes IsNot Nothing Then
                        wrType = (If(viewRes.ConnectionType, "")).Trim()
                    End If

                    ' Store on DConnection
                    conTMP.DConnection.WRType = wrType

                    ' Columns only for InterSystems IRIS
                    If QuickLogon = False AndAlso
                       wrType.IndexOf("InterSystems", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       wrType.IndexOf("IRIS", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        ' Both words must appear, in any case. For example, "InterSystems IRIS for
                        ' Health" passes, "InterSystems Caché" fails on IRIS, and a blank wrType
                        ' fails both, leaving SchemaColumns unchanged.
                        Dim colRes = WRServices.WRGetSchema(conTMP, "Columns")
                        If colRes IsNot Nothing AndAlso colRes.Result IsNot Nothing Then
                            conTMP.SchemaColumns = JsonConvert.DeserializeObject(Of DataTable)(colRes.Result)
                        End If
                    End If
                Case "InterSystems IRIS for Health"
                    ' Read exactly as in the InterSystems Caché branch.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Oracle"
                    ' Oracle's Tables collection is given two restrictions, owner and table name.
                    ' Two Nothings list every owner's tables.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing})
                    ' Views come from the all_views dictionary view rather than GetSchema. The
                    ' adapter runs the query on the connection held by DConnection.
                    Dim oracleviewsql = "SELECT owner, view_name FROM all_views ORDER BY owner, view_name"
                    Dim oracleviewsqlcmd As New OracleDataAdapter With {
                        .SelectCommand = New OracleCommand(oracleviewsql, CType(conTMP.DConnection.Connection, OracleConnection))
                    }
                    ' Fill adds the rows of all_views to a new SchemaViews table. The rows are sorted
                    ' by owner, then view name.
                    conTMP.SchemaViews = New DataTable
                    oracleviewsqlcmd.Fill(conTMP.SchemaViews)

                    If QuickLogon = False Then
                        ' Two Nothing restrictions again, so the columns of every owner and table
                        ' are listed.
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing})
                    End If
                Case "SQL Client"
                    ' For SqlClient the fourth restriction of the Tables collection is the table
                    ' type. One collection therefore yields tables with BASE TABLE and views with
                    ' View.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "BASE TABLE"})
                    conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "View"})
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If

                Case "RevQ SaaS"
                    ' The reports data service runs SQL text, so tables and views take two
                    ' INFORMATION_SCHEMA queries that differ only in TABLE_TYPE. No column list is
                    ' loaded for this type.
                    Dim tablesResult = conTMP.DConnection.Connection.GetReportsDataService(conTMP.DConnection.UserName, conTMP.DConnection.Password, conTMP.DConnection.DSN, "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'")
                    ' Declared As Object, so the DataSet member used below is resolved by late
                    ' binding at run time.
                    Dim views As Object = conTMP.DConnection.Connection.GetReportsDataService(conTMP.DConnection.UserName, conTMP.DConnection.Password, conTMP.DConnection.DSN, "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW'")


                    Dim tb As DataSet = tablesResult.Dataset
                    Dim vw As DataSet = views.DataSet
                    ' Only the first table of each returned DataSet is kept. An empty DataSet
                    ' raises an error here, which the outer Catch logs.
                    conTMP.SchemaTables = tb.Tables(0)
                    conTMP.SchemaViews = vw.Tables(0)


                Case "Datasent"
                    ' Each source from the server becomes one row. Fields are placed by index, so
                    ' the order of the Add calls below fixes which value lands in which column.
                    Dim ListSources = DataSent_M.GetSources(conTMP.DConnection.Server)
                    Dim dt As New DataTable
                    dt.Columns.Add("source_id")
                    dt.Columns.Add("name")
                    dt.Columns.Add("type")
                    dt.Columns.Add("focus")
                    dt.Columns.Add("direction")
                    dt.Columns.Add("createdAt")

                    For Each s In ListSources
                        Dim dtrow = dt.NewRow()
                        dtrow(0) = s.SourceId
                        dtrow(1) = s.Name
                        dtrow(2) = s.Type
                        dtrow(3) = s.Focus
                        dtrow(4) = s.Direction
                        dtrow(5) = s.CreatedAt
                        dt.Rows.Add(dtrow)
                    Next
                    ' Only SchemaTables is set for this type; views and columns keep what the
                    ' connection held before.
                    conTMP.SchemaTables = dt

                ' Two POSTs go through the same WebClient, one for base tables and one for views.
                ' Credentials travel as QueryString entries: Password as identifier, UserName as
                ' apiKey, DSN as customerID.
                Case "InterProse ACE"
                    Dim wc = CType(conTMP.DConnection.Connection, WebClient)
                    ' A new collection drops any parameters left on the client from an earlier
                    ' request.
                    wc.QueryString = New NameValueCollection
                    wc.QueryString.Add("identifier", conTMP.DConnection.Password)
                    wc.QueryString.Add("apiKey", conTMP.DConnection.UserName)
                    wc.QueryString.Add("customerID", conTMP.DConnection.DSN)
                    wc.QueryString.Add("type", "CUSTOM")
                    wc.QueryString.Add("generate", "true")
                    ' params is a JSON array, written with %5B and %5D as the URL-encoded
                    ' brackets. It holds one object whose name is SelectedProduct and whose value
                    ' is the SQL.
                    wc.QueryString.Add("params", "%5B{""name"":""" + conTMP.DConnection.SelectedProduct + """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'""}%5D")
                    ' WebClient appends its QueryString to the address, here Server, when it sends
                    ' the upload.
                    Dim result = CType(conTMP.DConnection.Connection, WebClient).UploadData(conTMP.DConnection.Server.ToString, "POST", System.Text.Encoding.UTF8.GetBytes(CType(conTMP.DConnection.Connection, WebClient).QueryString.ToString()))
                    ' The reply is decoded with the client's Encoding and parsed as untyped JSON.
                    ' The indexing and member calls that follow are late-bound calls on JSON
                    ' tokens.
                    Dim jsonobject = JsonConvert.DeserializeObject(CType(conTMP.DConnection.Connection, WebClient).Encoding.GetString(result))
                    Dim rows = jsonobject("rows")
                    Dim dt As New DataTable
                    ' Column names come from the property names of the first row only; Exit For
                    ' stops after it. With no rows, the table ends with neither columns nor rows.
                    For Each row In rows.Children
                        For Each cell In row.Children
                            dt.Columns.Add(cell.Name)
                        Next
                        Exit For
                    Next
                    ' Values are stored by position, so every row must list its properties in the
                    ' first row's order. For example, if row 1 is TABLE_SCHEMA, TABLE_NAME,
                    ' TABLE_TYPE, each later row's second property lands in TABLE_NAME. A row with
                    ' more properties than columns raises an error.
                    For Each row In rows.Children
                        Dim newRow = dt.NewRow()
                        Dim colIndex = 0
                        For Each cell In row.Children
                            ' cell is a JSON property; First is its value token, and Value gives
                            ' the plain value stored in the row.
                            newRow(colIndex) = cell.First.Value
                            colIndex += 1
                        Next
                        dt.Rows.Add(newRow)
                    Next

                    ' wc2 is the same WebClient, so its QueryString is replaced again. The request
                    ' is the same as the first except that it filters on VIEW.
                    Dim wc2 = CType(conTMP.DConnection.Connection, WebClient)
                    wc2.QueryString = New NameValueCollection
                    wc2.QueryString.Add("identifier", conTMP.DConnection.Password)
                    wc2.QueryString.Add("apiKey", conTMP.DConnection.UserName)
                    wc2.QueryString.Add("customerID", conTMP.DConnection.DSN)
                    wc2.QueryString.Add("type", "CUSTOM")
                    wc2.QueryString.Add("generate", "true")
                    wc2.QueryString.Add("params", "%5B{""name"":""" + conTMP.DConnection.SelectedProduct + """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW'""}%5D")
                    Dim result2 = CType(conTMP.DConnection.Connection, WebClient).UploadData(conTMP.DConnection.Server.ToString, "POST", System.Text.Encoding.UTF8.GetBytes(CType(conTMP.DConnection.Connection, WebClient).QueryString.ToString()))
                    Dim jsonobject2 = JsonConvert.DeserializeObject(CType(conTMP.DConnection.Connection, WebClient).Encoding.GetString(result2))
                    rows = Nothing
                    rows = jsonobject2("rows")
                    Dim dt2 As New DataTable
                    For Each row In rows.Children
                        For Each cell In row.Children
                            dt2.Columns.Add(cell.Name)
                        Next
                        Exit For
                    Next
                    For Each row In rows.Children
                        Dim newRow = dt2.NewRow()
                        Dim colIndex = 0
                        For Each cell In row.Children
                            newRow(colIndex) = cell.First.Value
                            colIndex += 1
                        Next
                        dt2.Rows.Add(newRow)
                    Next
                    ' Both tables are stored only after both requests have succeeded. A failure in
                    ' either one leaves SchemaTables and SchemaViews unchanged.
                    conTMP.SchemaTables = dt
                    conTMP.SchemaViews = dt2

                Case "InterSystems DeepSee"
                    ' Info/Cubes is appended directly to Server, so Server must end with a path
                    ' separator for the address to be well formed.
                    Dim request As WebRequest = WebRequest.Create(conTMP.DConnection.Server & "Info/Cubes")
                    request.Method = "POST"
                    ' Basic authentication sends UserName:Password as ASCII, Base64-encoded. For
                    ' example, user a and password b give a:b, sent as Basic YTpi.
                    request.Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(conTMP.DConnection.UserName & ":" & conTMP.DConnection.Password)))
                    Dim postData As String =
                            "This is a test that posts this string to a Web server."

                    Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)

                    request.ContentType = "application/x-www-form-urlencoded"

                    ' ContentLength must be set before GetRequestStream and must equal the number
                    ' of bytes written into the stream.
                    request.ContentLength = byteArray.Length

                    Dim responseFromServer As String
                    Using dataStream As Stream = request.GetRequestStream()
                        dataStream.Write(byteArray, 0, byteArray.Length)
                    End Using
                    Using response As WebResponse = request.GetResponse()
                        Using reader As New StreamReader(response.GetResponseStream())
                            responseFromServer = reader.ReadToEnd()
                        End Using
                    End Using

                    Dim listfolders As New List(Of String)
                    ' The JSON reply is mapped onto SeeCubes.Cubes, and its Result.Cubes list
                    ' supplies the names.
                    Dim output = JsonConvert.DeserializeObject(Of SeeCubes.Cubes)(responseFromServer)


                    Dim dt As New DataTable
                    dt.Columns.Add("TABLECATALOG")
                    dt.Columns.Add("TABLESCHEMA")
                    dt.Columns.Add("TABLENAME")
                    dt.Columns.Add("TABLETYPE")
                    ' Cubes with an empty name are skipped. Catalog and schema stay empty strings
                    ' and every row is typed BASE TABLE. No views or columns are loaded for this
                    ' type.
                    For i = 0 To output.Result.Cubes.Count - 1
                        'First Populate Tables
                        If output.Result.Cubes(i).name <> "" Then
                            Dim row = dt.NewRow()
                            row(0) = ""
                            row(1) = ""
                            row(2) = output.Result.Cubes(i).name
                            row(3) = "BASE TABLE"
                            dt.Rows.Add(row)
                        End If
                    Next
                    conTMP.SchemaTables = dt

                Case "InterSystems IRIS BI"
                    ' Same request and mapping as the InterSystems DeepSee branch: a POST to
                    ' Info/Cubes with Basic authentication, with each named cube listed as a BASE
                    ' TABLE.
                    Dim request As WebRequest = WebRequest.Create(conTMP.DConnection.Server & "Info/Cubes")
                    request.Method = "POST"
                    request.Headers.Add(HttpRequestHeader.Authorization, "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(conTMP.DConnection.UserName & ":" & conTMP.DConnection.Password)))
                    Dim postData As String =
                            "This is a test that posts this string to a Web server."

                    Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)

                    request.ContentType = "application/x-www-form-urlencoded"

                    request.ContentLength = byteArray.Length

                    ' The Using blocks close the streams and the response, also when a read fails.
                    Using dataStream As Stream = request.GetRequestStream()
                        dataStream.Write(byteArray, 0, byteArray.Length)
                    End Using
                    Dim responseFromServer As String
                    Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                        responseFromServer = reader.ReadToEnd()
                    End Using

                    Dim listfolders As New List(Of String)
                    Dim output = JsonConvert.DeserializeObject(Of SeeCubes.Cubes)(responseFromServer)


                    Dim dt As New DataTable
                    dt.Columns.Add("TABLECATALOG")
                    dt.Columns.Add("TABLESCHEMA")
                    dt.Columns.Add("TABLENAME")
                    dt.Columns.Add("TABLETYPE")
                    For i = 0 To output.Result.Cubes.Count - 1
                        'First Populate Tables
                        If output.Result.Cubes(i).name <> "" Then
                            Dim row = dt.NewRow()
                            row(0) = ""
                            row(1) = ""
                            row(2) = output.Result.Cubes(i).name
                            row(3) = "BASE TABLE"
                            dt.Rows.Add(row)
                        End If
                    Next
                    conTMP.SchemaTables = dt

                Case "ODBC"
                    ' Three Nothing restrictions list every catalog, schema and table the ODBC
                    ' driver reports.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If conTMP.DConnection.SelectedProduct <> "" Then
                        ' With a product selected, views are not queried. Instead SchemaViews gets
                        ' five unnamed columns, which DataTable names Column1 to Column5. They are
                        ' added to a new SchemaViews table.
                        conTMP.SchemaViews = New DataTable
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                    Else
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Standard ODBC"
                    ' Same steps as the ODBC branch, except that with a product selected the five
                    ' unnamed columns are added to SchemaViews as it stands, with no new table
                    ' made.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If conTMP.DConnection.SelectedProduct <> "" Then
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                    Else
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Rocket U2"
                    ' Same steps as the Standard ODBC branch.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If conTMP.DConnection.SelectedProduct <> "" Then
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                    Else
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Snowflake"
                    ' SHOW SCHEMAS runs first on the ODBC connection. AvailableSchemas is rebuilt
                    ' from scratch on each call, so schemas from an earlier load do not linger.
                    Dim cmd = New OdbcCommand()
                    cmd.Connection = CType(conTMP.DConnection.Connection, OdbcConnection)
                    cmd.CommandText = "SHOW SCHEMAS"

                    Dim SchemaAdapter As New OdbcDataAdapter(cmd)
                    Dim dtSchema As New DataTable
                    SchemaAdapter.Fill(dtSchema)
                    conTMP.AvailableSchemas = New List(Of String)
                    For Each row As DataRow In dtSchema.Rows
                        ' Index 1, the second column of each SHOW SCHEMAS row, is what goes into
                        ' the list.
                        conTMP.AvailableSchemas.Add(row.Item(1).ToString)
                    Next
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                    If conTMP.DConnection.SelectedProduct <> "" Then
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                    Else
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Select Platform"
                    ' Same steps as the Standard ODBC branch.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If conTMP.DConnection.SelectedProduct <> "" Then
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                        conTMP.SchemaViews.Columns.Add("")
                    Else
                        conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "OLEDB"
                    ' For OLE DB the fourth restriction of the Tables collection is the table
                    ' type: TABLE gives base tables and VIEW gives views.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                    conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If

                Case "MS Access"
                    ' Same restriction pattern as the OLEDB branch.
                    conTMP.SchemaTables = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                    conTMP.SchemaViews = conTMP.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
                    If QuickLogon = False Then
                        conTMP.SchemaColumns = conTMP.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If
                ' The ADOX catalog is opened on the existing connection, and its tables and
                ' columns are copied into DataTables laid out like ODBC schema results.
                ' SchemaColumns is replaced by an empty table even when QuickLogon is True.
                Case "Microsoft OLE DB for ODBC"
                    ' Step #1. Dimension the ADOX object.
                    Dim adoxCatalog As ADOX.Catalog
                    Dim adoxTable As ADOX.Table
                    Dim adoxColumn As ADOX.Column

                    ' Step #2. Open the Catalog object via the ADOX provider.

                    adoxCatalog = New ADOX.Catalog()
                    adoxCatalog.ActiveConnection = conTMP.DConnection.Connection

                    conTMP.SchemaTables = New DataTable
                    conTMP.SchemaViews = New DataTable
                    conTMP.SchemaColumns = New DataTable

                    conTMP.SchemaTables.Columns.Add("TABLE_CAT")
                    conTMP.SchemaTables.Columns.Add("TABLE_SCHEM")
                    conTMP.SchemaTables.Columns.Add("TABLE_NAME")
                    conTMP.SchemaTables.Columns.Add("TABLE_TYPE")
                    conTMP.SchemaTables.Columns.Add("REMARKS")

                    For Each adoxTable In adoxCatalog.Tables
                        Dim rowTable = conTMP.SchemaTables.NewRow()
                        ' Only TABLE_SCHEM and TABLE_NAME are filled; TABLE_CAT, TABLE_TYPE and
                        ' REMARKS stay DBNull.
                        rowTable.Item(1) = adoxTable.ParentCatalog
                        rowTable.Item(2) = adoxTable.Name
                        conTMP.SchemaTables.Rows.Add(rowTable)
                    Next
                    ' Views are not read from ADOX. SchemaViews gets five unnamed columns, which
                    ' DataTable names Column1 to Column5, and no rows.
                    conTMP.SchemaViews.Columns.Add("")
                    conTMP.SchemaViews.Columns.Add("")
                    conTMP.SchemaViews.Columns.Add("")
                    conTMP.SchemaViews.Columns.Add("")
                    conTMP.SchemaViews.Columns.Add("")

                    If QuickLogon = False Then
                        conTMP.SchemaColumns.Columns.Add("TABLE_QUALIFIER")
                        conTMP.SchemaColumns.Columns.Add("TABLE_OWNER")
                        conTMP.SchemaColumns.Columns.Add("TABLE_NAME")
                        conTMP.SchemaColumns.Columns.Add("COLUMN_NAME")
                        conTMP.SchemaColumns.Columns.Add("DATA_TYPE")
                        conTMP.SchemaColumns.Columns.Add("TYPE_NAME")
                        conTMP.SchemaColumns.Columns.Add("PRECISION")
                        conTMP.SchemaColumns.Columns.Add("LENGTH")
                        conTMP.SchemaColumns.Columns.Add("SCALE")
                        conTMP.SchemaColumns.Columns.Add("RADIX")
                        conTMP.SchemaColumns.Columns.Add("NULLABLE")
                        conTMP.SchemaColumns.Columns.Add("REMARKS")
                        conTMP.SchemaColumns.Columns.Add("COLUMN_DEF")

                        ' Each table is read in its own Try, so a table whose columns cannot be
                        ' read is skipped and the loop moves on. Rows added for that table before
                        ' the failure remain.
                        For Each adoxTable In adoxCatalog.Tables
                            Try
                                For Each adoxColumn In adoxTable.Columns
                                    Dim rowCol = conTMP.SchemaColumns.NewRow()
                                    ' DATA_TYPE holds the numeric ADOX data type, not a type name.
                                    ' TYPE_NAME and the size columns stay empty.
                                    Dim intDataType As Integer = CInt(adoxColumn.Type)
                                    rowCol.Item(2) = adoxTable.Name
                                    rowCol.Item(3) = adoxColumn.Name
                                    rowCol.Item(4) = intDataType
                                    conTMP.SchemaColumns.Rows.Add(rowCol)
                                Next
                            Catch ex As Exception

                            End Try
                        Next
                    End If
            End Select
        Catch ex As Exception
            ' When there is an inner exception, its message is joined on with a space; for example
            ' "Login failed" and "Timeout" give "Login failed Timeout". The exception is not
            ' rethrown, so whatever the branch set before failing stays on the connection.
            Dim Message As String = ex.Message
            If ex.InnerException IsNot Nothing Then Message &= " " & ex.InnerException.Message
            WriteLog(ProcessID, CQVFileName, "Error loading tables: " & Message, False, "LoadTables", "Error", 6987, conTMP)
        End Try

    End Sub

End Class
