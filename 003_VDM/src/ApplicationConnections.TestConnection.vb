' Checks whether a named connection profile's backing connection works, picking a probe by the
' profile's type string, and answers related lookups on the same Connections list. TestConnection
' returns True to signal failure: an empty result, a status other than ONLINE, a non-zero service
' status, a reply other than Success, or any exception caught below. A passing probe falls out of
' the Select, and the function ends returning the Boolean default False. The database probes use
' the TableList overload that takes a ConnectionSchema and read the database name from the first
' row of its result. Option Compare Text makes every string = and Select Case comparison here
' case-insensitive, so "sql" matches "SQL".
Option Compare Text
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports System.IO
Imports PELLANIA.ObreZoService
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports DevExpress.DataAccess.Sql

Partial Public Class ApplicationConnections

#Region "TestConnection"
    ''' <summary>
    ''' Scans every profile rather than stopping at the first match. A probe that passes does not
    ''' Return, so the loop goes on and a later profile with the same name is tested too. A name
    ''' with no match, or with only passing probes, ends the function with False.
    ''' </summary>
    Public Function TestConnection(ByVal Name As String) As Boolean
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = Name Then
                Try
                    ' Type is compared without regard to case. Any type string without a case of
                    ' its own goes to Case Else.
                    Select Case connectionSchema.DConnection.Type
                        Case "Document"
                            ' A Document profile is not probed and reports False, the same answer
                            ' as a pass.
                            Return False
                        Case "OLEDB"
                            ' ADOX reads the schema through the live OLE DB connection. A catalog
                            ' with no tables counts as failure, while an unusable connection
                            ' throws and lands in the Catch.
                            Dim Cat As New ADOX.Catalog()
                            Cat.ActiveConnection = connectionSchema.DConnection.Connection
                            With Cat
                                If .Tables.Count = 0 Then
                                    Return True
                                End If
                            End With
                        Case "SQL"
                            Dim dt As New DataTable
                            ' Here the third column of the first TableList row holds the database
                            ' name. An empty list makes Rows(0) throw, which the Catch turns into
                            ' True.
                            Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                            ' DATABASEPROPERTYEX returns the state as a sql_variant, and the CAST
                            ' to VARCHAR lets the DataTable column hold a plain string such as
                            ' ONLINE or OFFLINE.
                            Dim SQLSELECT As String = "SELECT CAST(DATABASEPROPERTYEX('" & dbName & "','Status') AS VARCHAR(20)) AS DBStatus"
                            With New SqlDataAdapter
                                .SelectCommand = New SqlCommand(SQLSELECT, CType(connectionSchema.DConnection.Connection, SqlClient.SqlConnection))
                                .Fill(dt)
                            End With
                            ' The status row must report ONLINE. No rows, a missing status or any
                            ' other status is the failure signal.
                            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)("DBStatus")) OrElse CStr(dt.Rows(0)("DBStatus")) <> "ONLINE" Then
                                Return True
                            End If
                        Case "DataService"
                            Dim Response As ObreZoWebServiceResponse
                            ' TestCredentials sends the profile's UserName, Password and DSN to
                            ' the service. A Status of 0 is the only pass.
                            Response = CType(connectionSchema.DConnection.Connection, ObreZoService.ObreZoWebService).TestCredentials(connectionSchema.DConnection.UserName, connectionSchema.DConnection.Password, connectionSchema.DConnection.DSN)
                            If CType(Response.Status, Integer) <> 0 Then Return True
                        ' Dremio has no probe and falls through as a pass.
                        Case "Dremio"
                        Case "QuaneVo"
                            ' The comparison with Success ignores case under Option Compare Text,
                            ' and any other reply is a failure.
                            If WRServices.WRTestConnection(connectionSchema) <> "Success" Then Return True
                        Case "API"
                            Dim httpWebRequest As WebRequest = WebRequest.Create(connectionSchema.DConnection.Server & "/apis")
                            httpWebRequest.Method = "POST"
                            ' Basic credentials are UserName:Password in ASCII, Base64-encoded;
                            ' for example, user and pass become dXNlcjpwYXNz.
                            httpWebRequest.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(connectionSchema.DConnection.UserName & ":" & connectionSchema.DConnection.Password)))
                            ' The body is the literal text Password=, nine bytes in UTF-8, and
                            ' ContentLength is set from that byte count before the request stream
                            ' is opened.
                            Dim json As String = "Password="
                            Dim byteDate As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
                            httpWebRequest.ContentType = "application/json"
                            httpWebRequest.ContentLength = byteDate.Length
                            Dim newStream As Stream = httpWebRequest.GetRequestStream()
                            newStream.Write(byteDate, 0, byteDate.Length)
                            newStream.Close()
                            ' The response body is read but not examined. The test passes as long
                            ' as GetResponse returns, while an HTTP error status makes it throw a
                            ' WebException that the Catch reports as failure.
                            Dim httpWebResponse As WebResponse = httpWebRequest.GetResponse()
                            newStream = httpWebResponse.GetResponseStream()
                            Dim reader As StreamReader = New StreamReader(newStream)
                            Dim responseFromServer As String = reader.ReadToEnd()
                            reader.Close()
                            newStream.Close()
                            httpWebResponse.Close()
                        Case "Gateway"
                            ' Same request as the API case, against the same /apis path, with the
                            ' same pass rule.
                            Dim httpWebRequest As WebRequest = WebRequest.Create(connectionSchema.DConnection.Server & "/apis")
                            httpWebRequest.Method = "POST"
                            httpWebRequest.Headers.Add(HttpRequestHeader.Authorization, "Basic " & Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(connectionSchema.DConnection.UserName & ":" & connectionSchema.DConnection.Password)))
                            Dim json As String = "Password="
                            Dim byteDate As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
                            httpWebRequest.ContentType = "application/json"
                            httpWebRequest.ContentLength = byteDate.Length
                            Dim newStream As Stream = httpWebRequest.GetRequestStream()
                            newStream.Write(byteDate, 0, byteDate.Length)
                            newStream.Close()
                            Dim httpWebResponse As WebResponse = httpWebRequest.GetResponse()
                            newStream = httpWebResponse.GetResponseStream()
                            Dim reader As StreamReader = New StreamReader(newStream)
                            Dim responseFromServer As String = reader.ReadToEnd()
                            reader.Close()
                            newStream.Close()
                            httpWebResponse.Close()
                        Case "CacheOLD"
                            ' Pauses one second before probing, as every database-style case below
                            ' does.
                            System.Threading.Thread.Sleep(1000)
                            ' With the data-service connector on, nothing is checked and the case
                            ' passes.
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                ' OpenDatabase is called late-bound on the stored connection with
                                ' a three-element restriction array whose third slot carries the
                                ' database name. An empty table is the failure signal.
                                Dim ds As DataTable = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        Case "DATABASES"
                            ' Follows exactly the CacheOLD steps.
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                Dim ds As DataTable = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        Case "InterSystems IRIS"
                            ' The connection's Database must equal USER, compared without case;
                            ' any other value counts as failure.
                            Dim schema As String = connectionSchema.DConnection.Connection.Database
                            If Not schema = "USER" Then Return True
                        Case "POSTGRESQL"
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                Dim ds As New DataTable
                                ' Without the PostgreSQL flag, the database name goes in the
                                ' restriction array. With it, three empty restrictions are sent
                                ' and the rows are filtered locally instead.
                                If Not connectionSchema.DConnection.PostgreSQL Then
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                Else
                                    ' New String(2) {} declares upper bound 2, so it holds three
                                    ' Nothing elements, the same length as the array above.
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String(2) {})
                                    Dim dv As New DataView(ds)
                                    ' RowFilter keeps only rows whose datname column equals the
                                    ' database name; for dbName sales, only rows with datname
                                    ' sales survive. If the result has no datname column, the
                                    ' filter throws and the Catch reports failure.
                                    dv.RowFilter = "datname = '" & dbName & "'"
                                    ds = dv.ToTable
                                End If
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        Case "MYSQL"
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dt As DataTable = TableList(connectionSchema)
                                ' Unlike the other cases, this path reads the schema from column 1
                                ' and the database from column 0 of the first TableList row, and
                                ' passes them as a two-element restriction array.
                                Dim schema As String = dt.Rows(0)(1)
                                Dim dbName As String = dt.Rows(0)(0)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & schema, False, "", "", 23941, connectionSchema)
                                Dim ds As New DataTable
                                If Not connectionSchema.DConnection.PostgreSQL Then
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {dbName, schema})
                                Else
                                    ' Both branches make the same call and differ only in the
                                    ' local datname filter, which here compares against the schema
                                    ' value.
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {dbName, schema})
                                    Dim dv As New DataView(ds)
                                    dv.RowFilter = "datname = '" & schema & "'"
                                    ds = dv.ToTable
                                End If
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        Case "SQLITE"
                            ' Same pattern as POSTGRESQL, including the datname filter when the
                            ' PostgreSQL flag is set.
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                Dim ds As New DataTable
                                If Not connectionSchema.DConnection.PostgreSQL Then
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                Else
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String(2) {})
                                    Dim dv As New DataView(ds)
                                    dv.RowFilter = "datname = '" & dbName & "'"
                                    ds = dv.ToTable
                                End If
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        ' An empty Type string follows the same steps as SQLITE.
                        Case ""
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                            Else
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                Dim ds As New DataTable
                                If Not connectionSchema.DConnection.PostgreSQL Then
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                Else
                                    ds = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String(2) {})
                                    Dim dv As New DataView(ds)
                                    dv.RowFilter = "datname = '" & dbName & "'"
                                    ds = dv.ToTable
                                End If
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                        Case Else
                            System.Threading.Thread.Sleep(1000)
                            If connectionSchema.DConnection.UseDataServiceConnector = True Then
                                ' With the connector on, the count query goes through
                                ' DataServiceStandardQuery, and its Result JSON is deserialized
                                ' into a DataTable by Json.NET. Zero rows is failure.
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                Dim rtn As StandardQueryResult = DataServiceStandardQuery(connectionSchema.DConnection, "SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;")
                                Dim dt As DataTable = JsonConvert.DeserializeObject(Of DataTable)(rtn.Result)
                                If dt.Rows.Count = 0 Then
                                    Return True
                                End If
                            Else
                                ' Without the connector, this is the same three-slot OpenDatabase
                                ' probe as CacheOLD.
                                Dim dbName As String = TableList(connectionSchema).Rows(0)(2)
                                WriteLog(ProcessID, RunInfo.View.ViewName, "Connect To Database : " & dbName, False, "", "", 23941, connectionSchema)
                                Dim ds As DataTable = connectionSchema.DConnection.Connection.OpenDatabase("SELECT COUNT (*) FROM INFORMATION_SCHEMA.TABLES;", New String() {Nothing, Nothing, dbName})
                                If ds.Rows.Count = 0 Then
                                    Return True
                                End If
                            End If
                    End Select
                Catch Ex As Exception
                    ' Any exception from a probe is logged with its message and reported as
                    ' failure, including a missing TableList row or a failed HTTP call.
                    WriteLog(ProcessID, RunInfo.View.ViewName, "Connection Test Error : " & Ex.Message, False, "", "", 3869, connectionSchema)
                    ' Closes the connection unless Closed reports it already closed or not yet
                    ' created. A QuaneVo profile always gets Close called, since Closed returns
                    ' False for that type. This line runs outside the Try, so an exception from
                    ' Close reaches the caller.
                    If Closed(connectionSchema.ConnectionName) = False Then connectionSchema.DConnection.Connection.Close()
                    Return True
                End Try
            End If
        Next
    End Function
#End Region

#Region "PrefixSchema"
    Public Function PrefixSchema(ByVal Name As String) As Boolean
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = Name Then
                ' The first profile whose name matches, compared without case, decides, and the
                ' flag is read from its DConnection.
                Return connectionSchema.DConnection.PrefixSchema
            End If
        Next
        ' An unknown name yields False.
        Return False
    End Function
    ''' <summary>
    ''' Looks up by name. The database probes above call another overload that takes the
    ''' ConnectionSchema and returns a table with Rows.
    ''' </summary>
    Public Function TableList(ByVal Name As String) As List(Of String)
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = Name Then
                Return connectionSchema.TableList
            End If
        Next
        ' An unknown name yields a new empty list rather than Nothing, so callers can iterate the
        ' result directly.
        Return New List(Of String)
    End Function
    ''' <summary>
    ''' Matches on SelectedConnection.
    ''' </summary>
    Public Function PrefixSchema() As Boolean
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = SelectedConnection Then
                Return connectionSchema.DConnection.PrefixSchema
            End If
        Next
        ' With no profile matching the selection, the answer is False, as in the named overload.
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when a matching connection is in the Closed state or holds no connection
    ''' yet (the placeholder Object of a profile just added). No match, or any other state, gives
    ''' False because the function ends without a Return, as does a web connection (QuaneVo, or the
    ''' web client of Datasent, InterProse ACE, DeepSee and IRIS BI, or RevQ's service).
    ''' </summary>
    Public Function Closed(ByVal Name As String) As Boolean
        For Each connectionSchema As ConnectionSchema In Connections
            If connectionSchema.ConnectionName = Name Then
                ' QuaneVo is answered before the connection object is inspected, so it is never
                ' reported as Closed.
                If connectionSchema.DConnection.Type = "QuaneVo" Then Return False
                ' A connection that is Nothing, or an instance of exactly Object, counts as
                ' closed.
                If connectionSchema.DConnection.Connection Is Nothing OrElse connectionSchema.DConnection.Connection.GetType() Is GetType(Object) Then Return True
                ' TryCast leaves objects that are not IDbConnection as Nothing, so they fall past
                ' this check. A match that is open keeps the loop going, so a later profile with
                ' the same name can still return True.
                Dim DbConnection = TryCast(connectionSchema.DConnection.Connection, IDbConnection)
                If DbConnection IsNot Nothing AndAlso DbConnection.State = ConnectionState.Closed Then Return True
            End If
        Next
    End Function

#End Region

End Class
