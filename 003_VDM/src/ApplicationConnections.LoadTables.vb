' Loads table, view and, unless QuickLogon is set, column metadata for one named connection into
' its SchemaTables, SchemaViews and SchemaColumns fields. LoadTables finds the entry in
' m_Connections, then picks a loading method from the connection's Type text: ADO.NET GetSchema
' with restriction arrays, a SQL query through a data adapter or report service, JSON fetched over
' HTTP and copied into a DataTable, or an ADOX catalog walk. Option Compare Text makes the name
' match and the Select Case labels case-insensitive. Any exception ends the load and is logged
' instead of thrown, so fields assigned before it keep their new values.
Option Compare Text

Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports ADOX
Imports SeeCubes
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Collections.Specialized
Imports Newtonsoft.Json

#Disable Warning BC42016 ' Conversion from 'OdbcConnection' to 'IDbConnection' is implicit
Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Load tables
    ''' </summary>
    Public Sub LoadTables(ByVal Name As String)

        ' If no entry in m_Connections carries the requested name, this new instance is the one
        ' the Select Case and the error log work with.
        Dim Current As New ConnectionSchema


        Try
            ' The loop never exits early, so when several entries share the name the last one
            ' wins. Under Option Compare Text the match ignores case, so "Sales" matches "SALES".
            For Each r In m_Connections
                If r.ConnectionName = Name Then
                    Current = r
                End If
            Next

            ' Option Compare Text also makes these case labels ignore letter case, so a Type of
            ' "odbc" takes the ODBC branch. Each branch decides on its own which of the three
            ' schema fields it sets.
            Select Case Current.DConnection.Type

                Case "InterSystems Caché"

                    ' The three Nothing restrictions leave catalog, schema and table name
                    ' unfiltered, so every table the provider reports is returned. The views and
                    ' columns calls use the same unfiltered form.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    ' With QuickLogon set, the column schema is skipped and SchemaColumns keeps
                    ' whatever value it held before.
                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "MySQL"

                    ' With the data service connector, table and view lists arrive as JSON text in
                    ' the Result of each returned object, and Newtonsoft's DataTable conversion
                    ' turns each into a DataTable. Otherwise the provider's GetSchema is called
                    ' directly.
                    If Current.DConnection.UseDataServiceConnector Then
                        Dim lret = DataServiceLoadTables(Current, "Tables")
                        Current.SchemaTables = JsonConvert.DeserializeObject(lret.Result, GetType(DataTable))
                        lret = DataServiceLoadTables(Current, "Views")
                        Current.SchemaViews = JsonConvert.DeserializeObject(lret.Result, GetType(DataTable))
                    Else
                        Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "InterSystems IRIS"

                    ' Same two paths as the branch above: JSON from the data service when
                    ' UseDataServiceConnector is set, direct GetSchema otherwise.
                    If Current.DConnection.UseDataServiceConnector Then
                        Dim lret = DataServiceLoadTables(Current, "Tables")
                        Current.SchemaTables = JsonConvert.DeserializeObject(lret.Result, GetType(DataTable))
                        lret = DataServiceLoadTables(Current, "Views")
                        Current.SchemaViews = JsonConvert.DeserializeObject(lret.Result, GetType(DataTable))
                    Else
                        Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "QuaneVo"

                    ' WRGetSchema is called once per schema kind. Its Result is JSON that becomes
                    ' a DataTable, and its ConnectionType names the kind of database behind the
                    ' service.
                    Dim wr = WRServices.WRGetSchema(Current, "Tables")
                    Current.SchemaTables = JsonConvert.DeserializeObject(wr.Result, GetType(DataTable))

                    ' If(..., "") turns a Nothing ConnectionType into an empty string, so Trim and
                    ' the IndexOf checks below always work on a string even when the service sends
                    ' none.
                    Dim wrType As String = If(wr.ConnectionType, "").Trim

                    Dim wrViews = WRServices.WRGetSchema(Current, "Views")
                    ' The views table is replaced only when the service returned JSON. Otherwise
                    ' SchemaViews keeps its previous value.
                    If wrViews.Result IsNot Nothing Then
                        Current.SchemaViews = JsonConvert.DeserializeObject(wrViews.Result, GetType(DataTable))
                    End If

                    ' The type from the tables call takes priority. The views call supplies it
                    ' only when the first one was blank or whitespace.
                    If String.IsNullOrWhiteSpace(wrType) AndAlso wrViews IsNot Nothing Then
                        wrType = If(wrViews.ConnectionType, "").Trim
                    End If

                    ' The detected type is stored as WRType; it is an empty string when neither
                    ' response named one.
                    Current.DConnection.WRType = wrType

                    ' Columns are requested only when the type contains both words checked below,
                    ' ignoring case. A type holding just one of them, or an empty type, gets no
                    ' column schema from this branch.
                    If Not QuickLogon AndAlso
                       wrType.IndexOf("InterSystems", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                       wrType.IndexOf("IRIS", StringComparison.OrdinalIgnoreCase) >= 0 Then

                        Dim wrColumns = WRServices.WRGetSchema(Current, "Columns")
                        ' Both the response and its Result are checked, so a missing column answer
                        ' leaves SchemaColumns unchanged instead of raising.
                        If wrColumns IsNot Nothing AndAlso wrColumns.Result IsNot Nothing Then
                            Current.SchemaColumns = JsonConvert.DeserializeObject(wrColumns.Result, GetType(DataTable))
                        End If
                    End If

                Case "InterSystems IRIS for Health"
                    ' This branch has no data service option: tables, views and, without
                    ' QuickLogon, columns all come from GetSchema.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Oracle"

                    ' This provider takes shorter restriction arrays than the three-element ones
                    ' used elsewhere. The two Nothing values leave owner and table name
                    ' unfiltered.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing})

                    ' Views come from a dictionary query instead of GetSchema. The result is a
                    ' two-column table of owner and view name, sorted by owner and then by name.
                    Dim sql = "SELECT owner, view_name FROM all_views ORDER BY owner, view_name"
                    Dim adapter = New Oracle.ManagedDataAccess.Client.OracleDataAdapter()
                    adapter.SelectCommand = New Oracle.ManagedDataAccess.Client.OracleCommand(sql, CType(Current.DConnection.Connection, Oracle.ManagedDataAccess.Client.OracleConnection))
                    ' Fill adds rows to a new SchemaViews table assigned to the schema object.
                    Current.SchemaViews = New DataTable
                    ' Fill opens the connection for the call if it is closed and leaves an already
                    ' open one open, as data adapters do.
                    adapter.Fill(Current.SchemaViews)

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing})
                    End If

                Case "SQL Client"

                    ' The fourth restriction is the table type. The same Tables collection is read
                    ' twice, once filtered to "BASE TABLE" for tables and once to "View" for
                    ' views.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "BASE TABLE"})
                    Current.SchemaViews = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "View"})

                    If Not QuickLogon Then
                        ' Four Nothing restrictions leave catalog, owner, table and column
                        ' unfiltered, so every column of every table is returned.
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If

                Case "RevQ SaaS"
                    ' Tables and views are listed by querying INFORMATION_SCHEMA.TABLES through
                    ' the report service with the stored user, password and DSN. Each result has
                    ' three columns: schema, name and type. This branch never loads column
                    ' metadata.
                    Dim sql = "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'"
                    Dim cmD = Current.DConnection.Connection.GetReportsDataService(Current.DConnection.UserName, Current.DConnection.Password, Current.DConnection.DSN, sql)
                    sql = "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW'"
                    Dim cmR = Current.DConnection.Connection.GetReportsDataService(Current.DConnection.UserName, Current.DConnection.Password, Current.DConnection.DSN, sql)
                    Dim rTables As DataSet = cmD.Dataset
                    Dim rViews As DataSet = cmR.DataSet
                    ' Only the first table of each returned DataSet is used.
                    Current.SchemaTables = rTables.Tables(0)
                    Current.SchemaViews = rViews.Tables(0)

                Case "Datasent"

                    ' Each source reported for the server becomes one row in a six-column table.
                    ' Columns.Add with only a name creates String columns.
                    Dim rSchema As List(Of SourceInfo) = DataSent_M.GetSources(Current.DConnection.Server)
                    Dim Schema As New DataTable
                    Schema.Columns.Add("source_id")
                    Schema.Columns.Add("name")
                    Schema.Columns.Add("type")
                    Schema.Columns.Add("focus")
                    Schema.Columns.Add("direction")
                    Schema.Columns.Add("createdAt")

                    For Each r In rSchema
                        Dim row As DataRow = Schema.NewRow
                        row(0) = r.SourceId
                        row(1) = r.Name
                        row(2) = r.Type
                        row(3) = r.Focus
                        row(4) = r.Direction
                        row(5) = r.CreatedAt
                        Schema.Rows.Add(row)
                    Next

                    ' Only SchemaTables is set here; SchemaViews and SchemaColumns keep their
                    ' previous values.
                    Current.SchemaTables = Schema


                Case "InterProse ACE"

                    ' The stored connection object for this type is a WebClient. Its QueryString
                    ' holds each request's parameters, and WebClient appends them to the address
                    ' on UploadData. The same parameter set is rebuilt later with a view query.
                    With CType(Current.DConnection.Connection, WebClient)
                        .QueryString = New NameValueCollection()
                        .QueryString.Add("identifier", Current.DConnection.Password)
                        .QueryString.Add("apiKey", Current.DConnection.UserName)
                        .QueryString.Add("customerID", Current.DConnection.DSN)
                        .QueryString.Add("type", "CUSTOM")
                        .QueryString.Add("generate", "true")
                        ' The params value is a one-element JSON array naming the selected product
                        ' and holding the SQL text, with its square brackets percent-encoded.
                        .QueryString.Add("params", "%5B{""name"":""" & Current.DConnection.SelectedProduct & """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'BASE TABLE'""}%5D")

                        ' The response bytes are decoded with the WebClient's own Encoding
                        ' setting, while the request bytes use UTF-8.
                        Dim ResponseTables() As Byte = .UploadData(Current.DConnection.Server.ToString, "POST", Encoding.UTF8.GetBytes(.QueryString.ToString()))
                        ' Without a target type, DeserializeObject yields a JSON object. Its
                        ' "rows" entry is expected to be an array of row objects whose property
                        ' names are the column names.
                        Dim rTables = JsonConvert.DeserializeObject(.Encoding.GetString(ResponseTables))
                        Dim rows = rTables("rows")
                        Dim Tables As New DataTable

                        ' Columns come from the property names of the first row only, because Exit
                        ' For stops after that row. If "rows" is empty, the table ends with no
                        ' columns and no rows.
                        For Each col In rows.Children
                            For Each item In col.Children
                                Tables.Columns.Add(item.Name)
                            Next
                            Exit For
                        Next

                        ' Values are placed by position, so every row must list its properties in
                        ' the same order as the first. For a row
                        ' {"TABLE_SCHEMA":"dbo","TABLE_NAME":"Orders","TABLE_TYPE":"BASE TABLE"},
                        ' r(0) gets "dbo", r(1) gets "Orders" and r(2) gets "BASE TABLE".
                        For Each row In rows.Children
                            Dim r = Tables.NewRow
                            Dim x As Integer = 0
                            For Each item In row.Children
                                ' Each child is a name and value pair. First gives its value
                                ' token, and Value is the plain scalar stored in the cell.
                                r(x) = item.First.Value
                                x += 1
                            Next
                            Tables.Rows.Add(r)
                        Next

                        ' A new collection replaces the previous parameters, so the view request
                        ' does not carry the table request's values twice.
                        .QueryString = New NameValueCollection()
                        .QueryString.Add("identifier", Current.DConnection.Password)
                        .QueryString.Add("apiKey", Current.DConnection.UserName)
                        .QueryString.Add("customerID", Current.DConnection.DSN)
                        .QueryString.Add("type", "CUSTOM")
                        .QueryString.Add("generate", "true")
                        .QueryString.Add("params", "%5B{""name"":""" & Current.DConnection.SelectedProduct & """,""value"":""SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_TYPE = 'VIEW'""}%5D")

                        Dim ResponseViews() As Byte = .UploadData(Current.DConnection.Server.ToString, "POST", Encoding.UTF8.GetBytes(.QueryString.ToString()))
                        Dim rViews = JsonConvert.DeserializeObject(.Encoding.GetString(ResponseViews))
                        ' Views are built exactly as tables were, but from the second response.
                        rows = Nothing : rows = rViews("rows")
                        Dim Views As New DataTable

                        For Each col In rows.Children
                            For Each item In col.Children
                                Views.Columns.Add(item.Name)
                            Next
                            Exit For
                        Next

                        For Each row In rows.Children
                            Dim r = Views.NewRow
                            Dim x As Integer = 0
                            For Each item In row.Children
                                r(x) = item.First.Value
                                x += 1
                            Next
                            Views.Rows.Add(r)
                        Next


                        ' Both tables are assigned only after both requests succeed, so a failure
                        ' in the view request leaves SchemaTables and SchemaViews as they were.
                        Current.SchemaTables = Tables
                        Current.SchemaViews = Views
                    End With

                Case "InterSystems DeepSee", "InterSystems IRIS BI"

                    ' The server address is joined directly to "Info/Cubes", so Server must end
                    ' with a separator for the URL to be correct.
                    Dim requestDeepSee As WebRequest = WebRequest.Create(Current.DConnection.Server & "Info/Cubes")

                    requestDeepSee.Method = "POST"

                    ' Create a new string for user and pass werb request
                    Dim mycredentialsDeepSee As String = Current.DConnection.UserName & ":" & Current.DConnection.Password

                    ' Turn the string into a byte array.
                    Dim byteArrayAuthenticateDeepSee() As Byte = System.Text.Encoding.ASCII.GetBytes(mycredentialsDeepSee)

                    ' Set the Request's Authorization header to use the byte array.
                    requestDeepSee.Headers.Add(System.Net.HttpRequestHeader.Authorization, "Basic " + System.Convert.ToBase64String(byteArrayAuthenticateDeepSee))

                    ' Create POST data and convert it to a byte array.
                    Dim postDataDeepSee As String = "This is a test that posts this string to a Web server."
                    Dim byteArrayDeepSee() As Byte = System.Text.Encoding.UTF8.GetBytes(postDataDeepSee)

                    ' Set the ContentType property of the WebRequest.
                    requestDeepSee.ContentType = "application/x-www-form-urlencoded"

                    ' Set the ContentLength property of the WebRequest.
                    requestDeepSee.ContentLength = byteArrayDeepSee.Length

                    ' Write the data to the request stream. Using closes the stream, and below the
                    ' response and its reader, even when writing or reading fails.
                    Using dataStreamDeepSee As System.IO.Stream = requestDeepSee.GetRequestStream
                        dataStreamDeepSee.Write(byteArrayDeepSee, 0, byteArrayDeepSee.Length)
                    End Using

                    ' Get the response and read the content.
                    Dim responseDeepSeeStr As String
                    Using responseDeepSee As WebResponse = requestDeepSee.GetResponse
                        Using readerDeepSee As New System.IO.StreamReader(responseDeepSee.GetResponseStream())
                            responseDeepSeeStr = readerDeepSee.ReadToEnd()
                        End Using
                    End Using

                    Dim resultadosDeepSee As New List(Of String)
                    ' The response JSON is read into the Cubes type. Each cube with a non-empty
                    ' name becomes one row with blank catalog and schema and the type "BASE
                    ' TABLE"; cubes without a name are dropped.
                    Dim myCubeList As SeeCubes.Cubes = JsonConvert.DeserializeObject(Of SeeCubes.Cubes)(responseDeepSeeStr)
                    Dim mySchemaDeepSee As New DataTable
                    ' These column names have no underscores, unlike the table schemas of other
                    ' branches.
                    mySchemaDeepSee.Columns.Add("TABLECATALOG")
                    mySchemaDeepSee.Columns.Add("TABLESCHEMA")
                    mySchemaDeepSee.Columns.Add("TABLENAME")
                    mySchemaDeepSee.Columns.Add("TABLETYPE")
                    For x As Integer = 0 To myCubeList.Result.Cubes.Count - 1
                        If myCubeList.Result.Cubes(x).name <> "" Then
                            Dim rowDeepSee As DataRow = mySchemaDeepSee.NewRow
                            rowDeepSee(0) = ""
                            rowDeepSee(1) = ""
                            rowDeepSee(2) = myCubeList.Result.Cubes(x).name
                            rowDeepSee(3) = "BASE TABLE"
                            mySchemaDeepSee.Rows.Add(rowDeepSee)
                        End If
                    Next

                    ' Cubes appear only in SchemaTables. Views and columns are not loaded for this
                    ' type.
                    Current.SchemaTables = mySchemaDeepSee

                Case "ODBC"

                    ' The ODBC Tables collection takes catalog, schema and table name
                    ' restrictions, and all three are left unfiltered here.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                    ' When a product is selected, views are not queried. SchemaViews gets a new table
                    ' of five columns so it has the same width as an ODBC Tables schema. DataTable
                    ' renames the empty names to Column1 to Column5.
                    If Current.DConnection.SelectedProduct <> "" Then
                        Current.SchemaViews = New DataTable
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                    Else
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Standard ODBC"

                    ' Tables and, without QuickLogon, columns load as in the ODBC branch, with the
                    ' same unfiltered restrictions.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                    If Current.DConnection.SelectedProduct <> "" Then
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                    Else
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Rocket U2"


                    ' This branch follows the same steps as the one above.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If Current.DConnection.SelectedProduct <> "" Then
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                    Else
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Snowflake"

                    Dim ofd As New DataTable

                    Dim com As New OdbcCommand

                    ' OdbcCommand.Connection takes an OdbcConnection, so this branch relies on the
                    ' stored connection being one.
                    com.Connection = Current.DConnection.Connection
                    com.CommandText = "SHOW SCHEMAS"

                    Dim da = New OdbcDataAdapter(com)

                    da.Fill(ofd)

                    ' The list is recreated on every call, so schema names from an earlier load
                    ' never pile up.
                    Current.AvailableSchemas = New System.Collections.Generic.List(Of String)

                    For Each r As DataRow In ofd.Rows

                        ' The schema name is read from the second column of each SHOW SCHEMAS row.
                        ' For example, a row whose index 1 holds "PUBLIC" adds "PUBLIC".
                        Current.AvailableSchemas.Add(r(1).ToString)

                    Next

                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})

                    If Current.DConnection.SelectedProduct <> "" Then
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                    Else
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "Select Platform"

                    ' Same steps as the ODBC-style branches above.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing})
                    If Current.DConnection.SelectedProduct <> "" Then
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                        Current.SchemaViews.Columns.Add("")
                    Else
                        Current.SchemaViews = Current.DConnection.Connection.GetSchema("Views", New String() {Nothing, Nothing, Nothing})
                    End If

                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing})
                    End If

                Case "OLEDB"

                    ' The OLE DB Tables restrictions are catalog, schema, table name and table
                    ' type. "TABLE" and "VIEW" split that one collection into tables and views.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "TABLE"})
                    Current.SchemaViews = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "VIEW"})
                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If

                Case "MS Access"

                    ' Same restriction pattern as the OLEDB branch.
                    Current.SchemaTables = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "TABLE"})
                    Current.SchemaViews = Current.DConnection.Connection.GetSchema("Tables", {Nothing, Nothing, Nothing, "VIEW"})
                    If Not QuickLogon Then
                        Current.SchemaColumns = Current.DConnection.Connection.GetSchema("Columns", New String() {Nothing, Nothing, Nothing, Nothing})
                    End If

                Case "Microsoft OLE DB for ODBC"

                    Dim cat As ADOX.Catalog

                    cat = New Catalog
                    ' ADOX reads the catalog through the ADO connection assigned to
                    ' ActiveConnection, so the stored connection must be one ADOX accepts.
                    cat.ActiveConnection = Current.DConnection.Connection
                    Dim MTables As ADOX.Tables = cat.Tables
                    Dim MTable As ADOX.Table
                    Dim MCol As ADOX.Column
                    Dim row As DataRow

                    ' All three schema fields are replaced with fresh tables. When QuickLogon is
                    ' on, SchemaColumns therefore ends as an empty table with no columns.
                    Current.SchemaTables = New DataTable
                    Current.SchemaViews = New DataTable
                    Current.SchemaColumns = New DataTable

                    ' The five column names mirror an ODBC Tables schema. Only TABLE_SCHEM and
                    ' TABLE_NAME are filled; catalog, type and remarks stay empty.
                    Current.SchemaTables.Columns.Add("TABLE_CAT")
                    Current.SchemaTables.Columns.Add("TABLE_SCHEM")
                    Current.SchemaTables.Columns.Add("TABLE_NAME")
                    Current.SchemaTables.Columns.Add("TABLE_TYPE")
                    Current.SchemaTables.Columns.Add("REMARKS")

                    For Each MTable In MTables
                        row = Current.SchemaTables.NewRow
                        row(1) = MTable.ParentCatalog
                        row(2) = MTable.Name
                        Current.SchemaTables.Rows.Add(row)
                    Next


                    ' SchemaViews gets five unnamed columns and no rows, which gives it the same
                    ' width as SchemaTables.
                    Current.SchemaViews.Columns.Add("")
                    Current.SchemaViews.Columns.Add("")
                    Current.SchemaViews.Columns.Add("")
                    Current.SchemaViews.Columns.Add("")
                    Current.SchemaViews.Columns.Add("")

                    If Not QuickLogon Then

                        ' The thirteen column names follow the ODBC column-schema layout. Only
                        ' TABLE_NAME, COLUMN_NAME and DATA_TYPE are set for each column.
                        Current.SchemaColumns.Columns.Add("TABLE_QUALIFIER")
                        Current.SchemaColumns.Columns.Add("TABLE_OWNER")
                        Current.SchemaColumns.Columns.Add("TABLE_NAME")
                        Current.SchemaColumns.Columns.Add("COLUMN_NAME")
                        Current.SchemaColumns.Columns.Add("DATA_TYPE")
                        Current.SchemaColumns.Columns.Add("TYPE_NAME")
                        Current.SchemaColumns.Columns.Add("PRECISION")
                        Current.SchemaColumns.Columns.Add("LENGTH")
                        Current.SchemaColumns.Columns.Add("SCALE")
                        Current.SchemaColumns.Columns.Add("RADIX")
                        Current.SchemaColumns.Columns.Add("NULLABLE")
                        Current.SchemaColumns.Columns.Add("REMARKS")
                        Current.SchemaColumns.Columns.Add("COLUMN_DEF")

                        For Each MTable In MTables

                            ' The Try around each table lets a table whose columns cannot be read
                            ' be skipped while the rest are still listed. Rows already added for
                            ' that table stay.
                            Try
                                For Each MCol In MTable.Columns

                                    row = Current.SchemaColumns.NewRow
                                    ' DATA_TYPE receives the numeric ADOX type code, not a type
                                    ' name.
                                    Dim tipo As Integer = MCol.Type
                                    row(2) = MTable.Name
                                    row(3) = MCol.Name
                                    row(4) = tipo
                                    Current.SchemaColumns.Rows.Add(row)

                                Next

                            Catch ex As Exception

                            End Try

                        Next

                    End If


                ' Unrecognized types fall here and leave every schema field untouched, with
                ' nothing logged.
                Case Else


            End Select

        Catch ex As Exception
            Dim smsg = ex.Message
            ' The inner exception's message is appended after a space, so provider errors wrapped
            ' in another exception still reach the log.
            If ex.InnerException IsNot Nothing Then
                smsg &= " " & ex.InnerException.Message
            End If
            ' The error is logged together with the connection schema and is not rethrown. The
            ' caller gets no signal beyond the log and whatever fields were already assigned.
            WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error loading tables: " & smsg, False, "LoadTables", "Error", 6987, Current, Nothing)
        End Try

    End Sub

End Class
#Enable Warning BC42016 ' Conversion from 'OdbcConnection' to 'IDbConnection' is implicit
