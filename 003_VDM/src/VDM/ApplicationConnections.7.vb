' Loads the schema metadata for one named connection and stores it on that connection's
' ConnectionSchema entry. LoadTables finds the entry by name, then branches on the connection's
' Type to fill SchemaTables, SchemaViews and, unless ArchveHelperConnection is set, SchemaColumns.
' Many branches call GetSchema on the live connection. Others post to web services, call an SDK,
' run catalog SQL or walk an ADOX catalog, and build DataTables by hand. Option Compare Text makes
' every = and Select Case string comparison here case-insensitive, including the name lookup and
' the type match. Any exception outside the per-table ADOX loop ends the load and is reported
' through ShowErrMsg instead of being rethrown.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Data.Odbc
Imports System.Collections.Specialized
Imports Oracle.ManagedDataAccess.Client

Namespace VDM
Partial Public Class ApplicationConnections
    ''' <summary>
    ''' Nothing is returned; callers read the loaded tables from the matching ApplicationConnections
    ''' entry afterwards. Name is matched without regard to case, so "Sales" and "SALES" find the
    ''' same entry.
    ''' </summary>
    Public Sub LoadTables(ByVal Name As String)
        'get the schema tables & views and store them in the database connection object
        Dim objValue As ConnectionSchema = New ConnectionSchema
        ' One Try wraps the lookup and every branch, so a failure at any step skips the rest of
        ' that branch and goes to the error report at the end.
        Try
            ' The loop does not exit on a match, so if two entries share a name the last one wins.
            ' If none matches, objValue stays the new ConnectionSchema created above and the
            ' Select Case runs against it.
            For Each conSchema As ConnectionSchema In ApplicationConnections
                If conSchema.ConnectionName = Name Then
                    objValue = conSchema
                End If
            Next
            ' Each Case compares the connection's Type against a type constant or literal. Only
            ' the first matching Case runs, and a Type that matches no Case leaves the entry
            ' unchanged.
            Select Case objValue.DConnection.Type
                Case SQLType
                    ' New String(2) {} is a three-element array of Nothing, so the catalog, schema
                    ' and name restrictions are all open and every table is returned.
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    ' When ArchveHelperConnection is set, the column schema is not fetched and
                    ' SchemaColumns keeps whatever it held before.
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case VDMType
                    Dim objResult As StandardQueryResult
                    Dim objResult1 As StandardQueryResult

                    ' With the data service connector, tables and views come back as JSON text in
                    ' Result. That text is deserialized straight into a DataTable, so its columns
                    ' are whatever the service sends.
                    If objValue.DConnection.UseDataServiceConnector Then

                        objResult = SendDataServiceCustomQuery(objValue, "Tables")
                        objValue.SchemaTables = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResult.Result)

                        objResult1 = SendDataServiceCustomQuery(objValue, "Views")
                        objValue.SchemaViews = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResult1.Result)
                    Else
                        objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    ' Columns are still read through Connection.GetSchema even when the tables and
                    ' views came through the data service connector.
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                ' Follows the same steps as the VDMType branch: connector JSON or GetSchema for
                ' tables and views, then GetSchema for columns.
                Case VDM64Type
                    Dim objResult As StandardQueryResult
                    Dim objResult1 As StandardQueryResult
                    If objValue.DConnection.UseDataServiceConnector Then

                        objResult = SendDataServiceCustomQuery(objValue, "Tables")
                        objValue.SchemaTables = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResult.Result)

                        objResult1 = SendDataServiceCustomQuery(objValue, "Views")
                        objValue.SchemaViews = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResult1.Result)
                    Else
                        objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case ifxType
                    Dim objResultTable As TableResult
                    Dim objResultView As TableResult

                    ' Tables and views are two separate custom queries, and each answer is JSON
                    ' deserialized into a DataTable.
                    objResultTable = SendifxCustomQuery(objValue, "Tables")
                    objValue.SchemaTables = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResultTable.Result)
                    objResultView = SendifxCustomQuery(objValue, "Views")
                    ' A view result of Nothing leaves SchemaViews as it was instead of replacing
                    ' it.
                    If Not objResultView.Result Is Nothing Then objValue.SchemaViews = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(objResultView.Result)
                    ' The connection's WRType is taken from the table query's reported
                    ' ConnectionType, so it is set only after that query succeeds.
                    objValue.DConnection.WRType = objResultTable.ConnectionType
                Case influxType
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case Oracle
                    ' This branch passes a two-element restriction array, leaving both
                    ' restrictions open.
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(1) {})
                    ' Views are read from the table_view_attributes catalog instead of GetSchema.
                    ' Each view name joins two codes with a dot, for example SYS_CODE "AB" and
                    ' TVA_CODE "ORDERS" give "AB.ORDERS", and TVA_DESC comes back as r1_text.
                    Dim schemaViews = "select SYS_CODE||'.'||TVA_CODE as tableName " & _
                                      ", TVA_DESC r1_text " & _
                                      "from table_view_attributes " & _
                                      "where TVA_VIEW = 'Y' "
                    Dim cmd As New OracleDataAdapter()
                    cmd.SelectCommand = New OracleCommand(schemaViews, CType(objValue.DConnection.Connection, OracleConnection))
                    ' Fill adds the query rows to the DataTable already held in SchemaViews and
                    ' returns the number of rows added.
                    Dim Fiew = cmd.Fill(objValue.SchemaViews)
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(1) {})
                Case unidataType
                    ' The fourth restriction of the Tables collection is the table type, so one
                    ' call with "Table" and one with "View" split the same collection into tables
                    ' and views.
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "Table"})
                    objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "View"})
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(3) {})
                Case CacheType
                    Dim obja1, obja2 As Object
                    ' Both catalog queries go through ExecuteSchemaQuery with the stored user
                    ' name, password and DSN. Only the first DataTable of each returned DataSet is
                    ' kept.
                    obja1 = objValue.DConnection.Connection.ExecuteSchemaQuery(objValue.DConnection.UserName, objValue.DConnection.Password, objValue.DConnection.DSN, "SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'")
                    obja2 = objValue.DConnection.Connection.ExecuteSchemaQuery(objValue.DConnection.UserName, objValue.DConnection.Password, objValue.DConnection.DSN, "SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS")
                    Dim Tdataset As DataSet = obja1.GetDatasetFill
                    Dim Vdataset As DataSet = obja2.GetDataset
                    objValue.SchemaTables = Tdataset.Tables(0)
                    objValue.SchemaViews = Vdataset.Tables(0)
                ' Under Option Compare Text this literal case matches the type in any letter case.
                Case "Aveva Historian"
                    ' The tag list comes from the historian SDK for the connection's Server. No
                    ' SQL schema is read in this branch.
                    Dim foodstuffs = AvevaHistorianSDK.QueryTagInfo(objValue.DConnection.Server)
                    Dim schemaTbl As New DataTable()
                    Dim colName As DataColumn = schemaTbl.Columns.Add(DISPLAY_NAME)
                    Dim colID As DataColumn = schemaTbl.Columns.Add("Tag_ID")
                    Dim colType As DataColumn = schemaTbl.Columns.Add("Type")
                    Dim colIO As DataColumn = schemaTbl.Columns.Add("IO")
                    Dim colDirect As DataColumn = schemaTbl.Columns.Add("Direction")
                    Dim colCreated As DataColumn = schemaTbl.Columns.Add("Created_At")
                    Dim newRow As DataRow
                    ' Cells are set by position in the column order added above, so reordering the
                    ' Columns.Add calls would put values under the wrong headings.
                    For Each item In foodstuffs
                        newRow = schemaTbl.NewRow()
                        newRow(0) = item.Name
                        newRow(1) = item.SourceId
                        newRow(2) = item.Type
                        newRow(3) = item.Focus
                        newRow(4) = item.Direction
                        newRow(5) = item.CreatedAt
                        schemaTbl.Rows.Add(newRow)
                    Next
                    ' Only SchemaTables is set here. SchemaViews and SchemaColumns keep their
                    ' earlier contents.
                    objValue.SchemaTables = schemaTbl
                Case PARADOXType
                    ' The same WebClient is reused for two requests, so its QueryString is
                    ' replaced with a new collection before each one. WebClient appends these
                    ' pairs to the request URI when it uploads.
                    CType(objValue.DConnection.Connection, WebClient).QueryString = New NameValueCollection
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("User", objValue.DConnection.Password)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("Pass", objValue.DConnection.UserName)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("Dbase", objValue.DConnection.DSN)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("type", "expistablecon")
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("jsonp", "NOPE")
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("prod", PRODUCT_SAVE_HEADER & objValue.DConnection.SelectedProduct & MSSQL_PART1)

                    ' UploadData blocks until the server answers and returns the raw response
                    ' bytes, which the next line decodes with the client's own Encoding.
                    Dim postData As Byte() = CType(objValue.DConnection.Connection, WebClient).UploadData(objValue.DConnection.Server.ToString(), HTTP_POST, System.Text.Encoding.UTF8.GetBytes(CType(objValue.DConnection.Connection, WebClient).QueryString.ToString))

                    Dim result As String = CType(objValue.DConnection.Connection, WebClient).Encoding.GetString(postData)
                    Dim tableName As String = ""
                    ' The non-generic DeserializeObject returns a JSON token tree, which is then
                    ' read late-bound. The rows are the children of the JDATA member.
                    Dim json = Newtonsoft.Json.JsonConvert.DeserializeObject(result)
                    Dim Tables = json(JDATA)
                    Dim Table = New DataTable
                    ' Column names come from the property names of the first item only, and Exit
                    ' For stops after it. An empty JDATA array yields a table with no columns and
                    ' no rows.
                    For Each TableItem In Tables.Children
                        For Each TableField In TableItem.Children
                            Table.Columns.Add(TableField.Name)
                        Next
                        Exit For
                    Next
                    ' Values are placed by position. An item with more fields than the first
                    ' raises an index error that the outer Catch reports, and an item with fewer
                    ' fields leaves the trailing cells DBNull.
                    For Each PostCode In Tables.Children
                        Dim newrow = Table.NewRow()
                        Dim count1 As Integer = 0
                        For Each TableField In PostCode.Children
                            newrow(count1) = TableField.Value.ToString
                            count1 += 1
                        Next
                        Table.Rows.Add(newrow)
                    Next

                    ' The second request differs from the first only in the product suffix, and it
                    ' returns the views list in the same JSON shape.
                    CType(objValue.DConnection.Connection, WebClient).QueryString = New NameValueCollection
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("User", objValue.DConnection.Password)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("Pass", objValue.DConnection.UserName)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("Dbase", objValue.DConnection.DSN)
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("type", "expistablecon")
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("jsonp", "NOPE")
                    CType(objValue.DConnection.Connection, WebClient).QueryString.Add("prod", PRODUCT_SAVE_HEADER & objValue.DConnection.SelectedProduct & PARADOX_VIEWS)
                    postData = CType(objValue.DConnection.Connection, WebClient).UploadData(objValue.DConnection.Server.ToString(), HTTP_POST, System.Text.Encoding.UTF8.GetBytes(CType(objValue.DConnection.Connection, WebClient).QueryString.ToString))

                    result = CType(objValue.DConnection.Connection, WebClient).Encoding.GetString(postData)
                    json = Nothing
                    tableName = ""
                    json = Newtonsoft.Json.JsonConvert.DeserializeObject(result)
                    Tables = Nothing
                    Tables = json(JDATA)
                    Dim Table1 = New DataTable
                    For Each TableItem In Tables.Children
                        For Each TableField In TableItem.Children
                            Table1.Columns.Add(TableField.Name)
                        Next
                        Exit For
                    Next
                    For Each PostCode In Tables.Children
                        Dim newrow = Table1.NewRow()
                        Dim count1 As Integer = 0
                        For Each TableField In PostCode.Children
                            newrow(count1) = TableField.Value.ToString
                            count1 += 1
                        Next
                        Table1.Rows.Add(newrow)
                    Next

                    ' Both tables are assigned only after both requests have been parsed, so a
                    ' failure in either request leaves the previous tables and views in place.
                    objValue.SchemaTables = Table
                    objValue.SchemaViews = Table1
                Case ServiceDesk
                    ' The endpoint is the connection's Server string with the cube path constant
                    ' appended directly, so Server must end the way that constant expects.
                    Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(objValue.DConnection.Server & SERVICE_DESK_MDX_CUBE)
                    request.Method = "POST"
                    ' The header is a fixed prefix followed by the Base64 of "user:password" in
                    ' ASCII. For example, user "a" and password "b" give "a:b", which encodes to
                    ' "YTpi".
                    request.Headers.Add(HttpRequestHeader.Authorization, SERVICE_DESK_AUTH & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(objValue.DConnection.UserName & ":" & objValue.DConnection.Password)))
                    Dim Data As String = SERVICE_DESK_MDX_VIEW_QUERY
                    Dim byteArray() As Byte = Encoding.UTF8.GetBytes(Data)
                    'set the content type of the data being posted to JSON
                    request.ContentType = "application/json"
                    'set the content length to the length of the byte array representing the post data
                    request.ContentLength = byteArray.Length
                    'get the request stream and write the post data to the stream
                    Dim dataStream As Stream = request.GetRequestStream()
                    ' The request stream is closed in Finally because the body must be complete
                    ' and closed before GetResponse can send the request.
                    Try
                        dataStream.Write(byteArray, 0, byteArray.Length)
                    Finally
                        dataStream.Close()
                    End Try
                    'we can now get the response from the request
                    Dim response As WebResponse = request.GetResponse()
                    Dim responseFromServer As String = ""
                    ' The Finally block closes the response even when reading the stream throws,
                    ' and the exception still reaches the outer Catch.
                    Try
                        'the response contains a stream of data, so get the stream and read it using a stream reader
                        dataStream = response.GetResponseStream()
                        Dim reader As New StreamReader(dataStream)

                        responseFromServer = reader.ReadToEnd()
                        'close all the streams
                        reader.Close()
                        dataStream.Close()
                    Finally
                        response.Close()
                    End Try

                    Dim tableNames As New List(Of String)
                    ' The JSON answer is mapped onto ServiceDeskCubes.RootObject. A missing Result
                    ' or Cubes member makes the loop below throw, and the outer Catch reports the
                    ' failure.
                    Dim objData As ServiceDeskCubes.RootObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceDeskCubes.RootObject)(responseFromServer)

                    Dim schemaTbl As New DataTable()
                    Dim colId As DataColumn = schemaTbl.Columns.Add(TABLE_SCHEMA)
                    Dim colName As DataColumn = schemaTbl.Columns.Add(TABLE_CATALOG)
                    schemaTbl.Columns.Add(TABLE_ELMENT)
                    Dim colAt As DataColumn = schemaTbl.Columns.Add(HEADER_ELM)
                    ' Each named cube becomes one row with an empty schema and catalog, the cube
                    ' name in the third column and "Table" in the fourth. An empty Cubes list
                    ' leaves a four-column table with no rows.
                    For index = 0 To objData.Result.Cubes.Count - 1
                        ' In VB, comparing a string with = Nothing treats Nothing as "", so cubes
                        ' whose name is empty are skipped as well as those whose name is Nothing.
                        If Not objData.Result.Cubes(index).name = Nothing Then
                            Dim newrow = schemaTbl.NewRow
                            newrow(0) = ""
                            newrow(1) = ""
                            newrow(2) = objData.Result.Cubes(index).name
                            newrow(3) = "Table"
                            schemaTbl.Rows.Add(newrow)
                        End If
                    Next

                    ' Only SchemaTables is replaced. The views and columns already stored for this
                    ' connection are kept.
                    objValue.SchemaTables = schemaTbl
                Case xmlidType
                    ' This branch repeats the ServiceDesk steps: same endpoint constant, same
                    ' query, the same four-column result and the same row rule.
                    Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(objValue.DConnection.Server & SERVICE_DESK_MDX_CUBE)
                    request.Method = "POST"
                    request.Headers.Add(HttpRequestHeader.Authorization, SERVICE_DESK_AUTH & Convert.ToBase64String(System.Text.ASCIIEncoding.ASCII.GetBytes(objValue.DConnection.UserName & ":" & objValue.DConnection.Password)))
                    Dim Data As String = SERVICE_DESK_MDX_VIEW_QUERY
                    Dim byteArray() As Byte = Encoding.UTF8.GetBytes(Data)
                    'set the content type of the data being posted to JSON
                    request.ContentType = "application/json"
                    'set the content length to the length of the byte array representing the post data
                    request.ContentLength = byteArray.Length
                    'get the request stream and write the post data to the stream
                    Dim dataStream As Stream = request.GetRequestStream()
                    Try
                        dataStream.Write(byteArray, 0, byteArray.Length)
                    Finally
                        dataStream.Close()
                    End Try
                    'we can now get the response from the request
                    Dim response As WebResponse = request.GetResponse()
                    Dim responseFromServer As String = ""
                    Try
                        'the response contains a stream of data, so get the stream and read it using a stream reader
                        dataStream = response.GetResponseStream()
                        Dim reader As New StreamReader(dataStream)

                        responseFromServer = reader.ReadToEnd()
                        'close all the streams
                        reader.Close()
                        dataStream.Close()
                    Finally
                        response.Close()
                    End Try

                    Dim tableNames As New List(Of String)
                    Dim objData As ServiceDeskCubes.RootObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ServiceDeskCubes.RootObject)(responseFromServer)

                    Dim schemaTbl As New DataTable()
                    schemaTbl.Columns.Add(TABLE_SCHEMA)
                    Dim colName As DataColumn = schemaTbl.Columns.Add(TABLE_CATALOG)
                    Dim Acol As DataColumn = schemaTbl.Columns.Add(TABLE_ELMENT)
                    Dim colAt As DataColumn = schemaTbl.Columns.Add(HEADER_ELM)
                    For index = 0 To objData.Result.Cubes.Count - 1
                        If Not objData.Result.Cubes(index).name = Nothing Then
                            Dim newrow = schemaTbl.NewRow
                            newrow(0) = ""
                            newrow(1) = ""
                            newrow(2) = objData.Result.Cubes(index).name
                            newrow(3) = "Table"
                            schemaTbl.Rows.Add(newrow)
                        End If
                    Next

                    objValue.SchemaTables = schemaTbl
                Case ExchangeHelper
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    ' A non-empty SelectedProduct skips the views schema and instead adds five
                    ' unnamed columns to the SchemaViews table already held. DataTable names them
                    ' Column1, Column2 and so on, and no rows are added. An empty SelectedProduct,
                    ' or Nothing, which VB compares equal to "", falls through to GetSchema.
                    If Not objValue.DConnection.SelectedProduct = "" Then
                        objValue.SchemaViews.Columns.Add("")
                        Dim colRawDesc As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colDirect As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colCreated As DataColumn = objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                    Else
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If

                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case INFORMIXType
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    ' Uses the same SelectedProduct rule as the ExchangeHelper branch: five
                    ' unnamed columns and no rows when a product is set, otherwise views from
                    ' GetSchema.
                    If Not objValue.DConnection.SelectedProduct = "" Then

                        Dim colMultiName As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colRawDesc As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colDirect As DataColumn = objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                    Else
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case ODBCType
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    ' Uses the same SelectedProduct rule as the branches above for SchemaViews.
                    If Not objValue.DConnection.SelectedProduct = "" Then
                        Dim colVirtual As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colMultiName As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colRawDesc As DataColumn = objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                        Dim colDirect As DataColumn = objValue.SchemaViews.Columns.Add("")
                    Else
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case OLEType
                    ' The OLE type is queried through ODBC classes, so the stored connection must
                    ' be an OdbcConnection. Any other connection type fails the cast and the outer
                    ' Catch reports it.
                    Dim selectCommand As New OdbcCommand()
                    selectCommand.Connection = CType(objValue.DConnection.Connection, OdbcConnection)
                    selectCommand.CommandText = "select TABLE_CAT,TABLE_SCHEM From INFORMATION_SCHEMA.TABLES"

                    Dim adapter As New OdbcDataAdapter(selectCommand)

                    Dim table As New DataTable()
                    Dim rowsFilled = adapter.Fill(table)

                    ' AvailableSchemas is replaced with a new list on every call, so schema names
                    ' from an earlier load do not carry over.
                    objValue.AvailableSchemas = New List(Of String)
                    ' One entry is added per distinct schema name in INFORMATION_SCHEMA.TABLES.
                    ' A DBNull schema becomes "".
                    For Each drRow As DataRow In table.Rows
                        ' List.Contains compares ordinally and ignores Option Compare Text, so
                        ' schema names that differ only in case are both kept.
                        If Not objValue.AvailableSchemas.Contains(drRow(1).ToString) Then objValue.AvailableSchemas.Add(drRow(1).ToString)
                    Next

                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    ' After the schema list is built, this branch follows the same SelectedProduct
                    ' rule for views as the ExchangeHelper branch.
                    If Not objValue.DConnection.SelectedProduct = "" Then
                        Dim colCompany As DataColumn = objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                        Dim colInst As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colIsHist As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colId As DataColumn = objValue.SchemaViews.Columns.Add("")
                    Else
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case Technosoftware
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String(2) {})
                    ' Uses the same SelectedProduct rule as the branches above for SchemaViews.
                    If Not objValue.DConnection.SelectedProduct = "" Then
                        objValue.SchemaViews.Columns.Add("")
                        objValue.SchemaViews.Columns.Add("")
                        Dim colDirect As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colCreated As DataColumn = objValue.SchemaViews.Columns.Add("")
                        Dim colUnits As DataColumn = objValue.SchemaViews.Columns.Add("")
                    Else
                        objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Views", New String(2) {})
                    End If
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(2) {})
                Case ExoticLibraries
                    ' This branch passes the table-type restriction in upper case ("TABLE",
                    ' "VIEW"), where the unidataType branch passes "Table" and "View".
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                    objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(3) {})
                Case unidataNETType
                    ' Uses the same upper-case type restrictions as the ExoticLibraries branch.
                    objValue.SchemaTables = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                    objValue.SchemaViews = objValue.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
                    If Not ArchveHelperConnection Then _
                        objValue.SchemaColumns = objValue.DConnection.Connection.GetSchema("COLUMNS", New String(3) {})
                Case AccessType
                    ' The Access schema is read through an ADOX Catalog bound to the open
                    ' connection instead of through GetSchema.
                    Dim cat As New ADOX.Catalog
                    cat.ActiveConnection = objValue.DConnection.Connection
                    Dim table As ADOX.Table

                    ' All three tables are replaced with new empty DataTables. When
                    ' ArchveHelperConnection is set, SchemaColumns therefore ends up with no
                    ' columns and no rows.
                    objValue.SchemaTables = New DataTable()
                    objValue.SchemaViews = New DataTable()
                    objValue.SchemaColumns = New DataTable()
                    Dim colTableCat As DataColumn = objValue.SchemaTables.Columns.Add(TABLE_CATALOG)
                    Dim colTableSchema As DataColumn = objValue.SchemaTables.Columns.Add(TABLE_SCHEMA)
                    Dim colTableName As DataColumn = objValue.SchemaTables.Columns.Add(TABLE_NAME)
                    Dim colTableType As DataColumn = objValue.SchemaTables.Columns.Add(TABLE_TYPE)
                    Dim colTableDesc As DataColumn = objValue.SchemaTables.Columns.Add(DESCRIPTION)

                    ' A row is added for every entry in cat.Tables, with no filter on table type.
                    ' Only the schema cell, which receives ParentCatalog, and the name cell are
                    ' set, so catalog, type and description stay DBNull.
                    For Each table In cat.Tables
                        Dim newrow As DataRow = objValue.SchemaTables.NewRow
                        newrow(1) = table.ParentCatalog
                        newrow(2) = table.Name
                        objValue.SchemaTables.Rows.Add(newrow)
                    Next

                    ' SchemaViews gets five unnamed columns, auto-named Column1 to Column5, and no
                    ' rows in this branch.
                    Dim colRawVirt As DataColumn = objValue.SchemaViews.Columns.Add("")
                    objValue.SchemaViews.Columns.Add("")
                    objValue.SchemaViews.Columns.Add("")
                    Dim colRawDesc As DataColumn = objValue.SchemaViews.Columns.Add("")
                    objValue.SchemaViews.Columns.Add("")
                    If Not ArchveHelperConnection Then
                        ' The thirteen columns are added in a fixed order because the loop below
                        ' writes cells by index. Moving a Columns.Add call shifts which heading
                        ' each value lands under.
                        Dim colXColName As DataColumn = objValue.SchemaColumns.Columns.Add(COLUMN_NAME)
                        Dim colXTableName As DataColumn = objValue.SchemaColumns.Columns.Add("TABLE_OWNER")
                        Dim colCatalogName As DataColumn = objValue.SchemaColumns.Columns.Add(TABLE_NAME)
                        objValue.SchemaColumns.Columns.Add(COLUMN_SCHEMA)
                        Dim colXDatType As DataColumn = objValue.SchemaColumns.Columns.Add(DATA_TYPE)
                        Dim colXColumLength As DataColumn = objValue.SchemaColumns.Columns.Add(CHARACTER_MAXIMUM_LENGTH)
                        Dim colDateType As DataColumn = objValue.SchemaColumns.Columns.Add("NUMERIC_PRECISION")
                        objValue.SchemaColumns.Columns.Add("NUMERIC_SCALE")
                        Dim colTableCatalog As DataColumn = objValue.SchemaColumns.Columns.Add(COLUMN_DEFAULT)
                        Dim colNullable As DataColumn = objValue.SchemaColumns.Columns.Add("IS_NULLABLE")
                        objValue.SchemaColumns.Columns.Add("ORDINAL_POSITION")
                        objValue.SchemaColumns.Columns.Add(DESCRIPTION)
                        Dim colFlags As DataColumn = objValue.SchemaColumns.Columns.Add("COLUMN_FLAGS")

                        For Each tbl As ADOX.Table In cat.Tables
                            ' This per-table Try swallows any error, so a table whose columns
                            ' cannot be read is skipped silently. Rows already added for that
                            ' table before the error stay in SchemaColumns.
                            Try
                                For Each _Column As ADOX.Column In tbl.Columns
                                    ' Cells go in by position: the table name in the third column,
                                    ' the column name in the first, and the ADOX type code as an
                                    ' integer in the fifth. The other columns stay DBNull.
                                    Dim newrow As DataRow = objValue.SchemaColumns.NewRow
                                    ' The ADOX type value is stored as its integer code, so
                                    ' consumers of SchemaColumns receive a number in the DATA_TYPE
                                    ' column.
                                    Dim tp As Integer = _Column.Type
                                    newrow(2) = tbl.Name
                                    newrow(0) = _Column.Name
                                    newrow(4) = tp
                                    objValue.SchemaColumns.Rows.Add(newrow)
                                Next
                            Catch ex As Exception

                            End Try

                        Next
                    End If
            End Select
        Catch ex As Exception
            ' Only one level of inner exception is appended, joined by CRLF; for example, "A" with
            ' inner "B" becomes "A", a line break, then "B".
            Dim emessage As String = ex.Message
            If Not ex.InnerException Is Nothing Then
                emessage = emessage & vbCrLf & ex.InnerException.Message
            End If
            ' The entry is passed along with the message. If no entry matched Name, that is the
            ' new ConnectionSchema created at the start.
            ShowErrMsg(CurrentUserName, CurrentMachineName, "Error Loading Tables: " & emessage, False, "LoadTables", cERCON000, 6987, objValue)
        End Try
    End Sub
End Class
End Namespace
