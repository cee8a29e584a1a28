' Looks up entries in the shared Connections collection by name and reports on them: whether a
' connection is closed, whether it or a saved profile exists, which database it points at, and
' which tables its source lists. The Update methods store copies of result tables on the matching
' entry, found either by an explicit name or by the [Alias] field. Option Compare Text makes the
' string comparisons here, including the Select Case type codes, case-insensitive, so "iris"
' matches "IRIS". Each lookup except the one-argument Closed stops at the first entry whose name
' matches.
Option Compare Text
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports U2.Data
Imports U2.Data.Client.Sql
Imports Oracle.ManagedDataAccess.Client
Imports InterSystems.Data.CacheClient
Imports InterSystems.Data.IRISClient
Imports InterSystems.Data.CacheClient.CacheCommand
Imports InterSystems.Data.CacheClient.CacheConnection
Imports InterSystems.Data.CacheClient.CacheException
Imports InterSystems.Data.CacheTypes
Imports InterSystems.Data.CacheClient.ErrorEventHandler
Imports DevExpress.XtraEditors
Imports VDM.RevQService
Namespace VDM
Partial Public Class ApplicationConnections

    ''' <summary>
    ''' Name the single-argument Update methods use to pick their entry. While it is Nothing, VB
    ''' treats it as equal to an empty string, so an entry with an empty ConnectionName would match.
    ''' </summary>
    Private [Alias] As String

    ''' <summary>
    ''' Returns True only when a matching entry fails its check. Select Case True runs the first
    ''' Case whose condition holds, so the type codes act as a switch, and types with empty cases
    ''' have no check. A match that passes its check lets the loop go on, so a later entry with the
    ''' same name can still return True. With no failing match the function ends with the Boolean
    ''' default, False.
    ''' </summary>
    Public Function Closed(Name As String) As Boolean
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case XCON.DConnection.Type = "REVQ"
                        ' REVQ connections are tested by a credential call on the web service, and
                        ' any nonzero Status counts as closed.
                        Dim Status As WebServiceResponse = DirectCast(XCON.DConnection.Connection, RevQWebService).TestCredentials(XCON.DConnection.UserName, XCON.DConnection.Password, XCON.DConnection.DSN)
                        If Status.Status <> 0 Then
                            Return True
                        End If
                    Case XCON.DConnection.Type = "SALESFORCE"
                    Case XCON.DConnection.Type = "OLEDB"
                    Case XCON.DConnection.Type = "DBX_REST"
                    Case XCON.DConnection.Type = "IRIS"
                        ' The IRIS status comes back as a string, and only "1" counts as open.
                        Dim ConnectionStatus As String = GetIRISConnectionStatus(XCON)
                        If ConnectionStatus <> "1" Then
                            Return True
                        End If
                    Case XCON.DConnection.Type = "DATASERVICECODE"
                    Case Else
                        Try
                            ' With the data service connector, the live connection object is not
                            ' consulted: a round trip is made and its Message must be "1". Any
                            ' exception from either path, including a Nothing Connection, is
                            ' caught and reported as closed.
                            If XCON.DConnection.UseDataServiceConnector Then
                                Dim Result As StandardQueryResult = DataServiceConnection(XCON)
                                If Result.Message <> "1" Then
                                    Return True
                                End If
                            Else
                                If XCON.DConnection.Connection.State = ConnectionState.Closed Then
                                    Return True
                                End If
                            End If
                        Catch ex As Exception
                            Return True
                        End Try
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Does the same lookup as the one-argument overload but returns a ConnectionState. There is no
    ''' Try here, so an exception from the data service call or a Nothing Connection reaches the
    ''' caller.
    ''' </summary>
    Public Function Closed(Name As String, State As Boolean) As ConnectionState
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case XCON.DConnection.Type = "REVQ"
                        Return ConnectionState.Open
                    Case XCON.DConnection.Type = "SALESFORCE"
                        Return ConnectionState.Open
                    ' OLEDB and DBX_REST have no check here and report open. A name with no match
                    ' gives the enum default 0, which is ConnectionState.Closed.
                    Case XCON.DConnection.Type = "OLEDB"
                        Return ConnectionState.Open
                    Case XCON.DConnection.Type = "DBX_REST"
                        Return ConnectionState.Open
                    Case XCON.DConnection.Type = "IRIS"
                        Dim ConnectionStatus As String = GetIRISConnectionStatus(XCON)
                        If ConnectionStatus <> "1" Then
                            Return ConnectionState.Closed
                        Else
                            Return ConnectionState.Open
                        End If
                    Case XCON.DConnection.Type = "DATASERVICECODE"
                        Return ConnectionState.Open
                    Case Else
                        If XCON.DConnection.UseDataServiceConnector Then
                            Dim Result As StandardQueryResult = DataServiceConnection(XCON)
                            If Result.Message = "1" Then
                                Return ConnectionState.Open
                            Else
                                Return ConnectionState.Closed
                            End If
                        Else
                            ' Without the connector, the provider's own State is passed through,
                            ' so values other than Open and Closed, such as Connecting or Broken,
                            ' can reach the caller.
                            Return XCON.DConnection.Connection.State
                        End If
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds the table list for one connection, mostly through the provider's GetSchema("Tables",
    ''' restrictions). IRIS and any type not listed give back the new DataTable empty, with no
    ''' columns.
    ''' </summary>
    Private Function QuerySchema(cnndata As ConnectionSchema) As DataTable
        Dim RET As New DataTable
        Select Case cnndata.DConnection.Type
            Case "SQLS_AZURE"
                ' New String(2) {} is a three-element array of Nothing, because VB takes the upper
                ' bound, so all three restriction positions are left unfiltered.
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "NETEZZA"
                If cnndata.DConnection.UseDataServiceConnector Then
                    Dim DataServiceResults As StandardQueryResult = DataServiceConnection(cnndata, "Tables")
                    ' The data service sends the table list as JSON in Result, and it is rebuilt
                    ' into a DataTable, so the columns follow whatever the service serialized.
                    RET = JsonConvert.DeserializeObject(Of DataTable)(DataServiceResults.Result)
                Else
                    RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
                End If
            Case "ACCESS"
                If cnndata.DConnection.UseDataServiceConnector Then
                    Dim DataServiceResults As StandardQueryResult = DataServiceConnection(cnndata, "Tables")
                    RET = JsonConvert.DeserializeObject(Of DataTable)(DataServiceResults.Result)
                Else
                    RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
                End If
            Case "IRIS"
                ' Do Nothing
            Case "MONGO"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "OPUB"
                ' Four restrictions: the first three are left open and the fourth limits the table
                ' type.
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE_TYPE_1"})
            Case "U2_LOCAL"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "U2_REMOTE"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "FILE"
                ' Gives two restriction slots, since New String(1) {} has elements 0 and 1.
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(1) {})
            Case "WEBREPORT"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "JSON"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "REST"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String(2) {})
            Case "CACHE"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE_TYPE_2"})
            Case "WEB"
                RET = cnndata.DConnection.Connection.GetSchema("Tables", New String() {Nothing, Nothing, Nothing, "TABLE_TYPE_2"})
            Case "PARADOX"
                ' PARADOX has no GetSchema call here. An ADOX catalog enumerates the tables, and a
                ' five-column table is built by hand that fills only indexes 1 and 2, with the
                ' parent catalog and the table name.
                Dim Cat As New ADOX.Catalog With {.ActiveConnection = cnndata.DConnection.Connection}
                Dim Col1 As DataColumn = RET.Columns.Add("COLUMN_1")
                Dim Col2 As DataColumn = RET.Columns.Add("COLUMN_2")
                Dim Col3 As DataColumn = RET.Columns.Add("COLUMN_3")
                Dim Col4 As DataColumn = RET.Columns.Add("COLUMN_4")
                RET.Columns.Add("COLUMN_5")
                For Each Tbl As ADOX.Table In Cat.Tables
                    Dim Row As DataRow = RET.NewRow
                    Row(1) = Tbl.ParentCatalog
                    Row(2) = Tbl.Name
                    RET.Rows.Add(Row)
                Next
                ' Adds five columns with empty names to the entry's SchemaViews, and
                ' DataColumnCollection gives each a generated default name. Each call adds five
                ' more columns.
                Dim ViewCol1 As DataColumn = cnndata.SchemaViews.Columns.Add("")
                Dim ViewCol2 As DataColumn = cnndata.SchemaViews.Columns.Add("")
                Dim ViewCol3 As DataColumn = cnndata.SchemaViews.Columns.Add("")
                Dim ViewCol4 As DataColumn = cnndata.SchemaViews.Columns.Add("")
                Dim ViewCol5 As DataColumn = cnndata.SchemaViews.Columns.Add("")
        End Select
        Return RET
    End Function

    ''' <summary>
    ''' True for the first entry whose name matches case-insensitively; False when none does.
    ''' </summary>
    Public Function Exists(Name As String) As Boolean
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case Else
                        Return True
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Checks the saved profile list from GetAvailableConnections rather than the Connections
    ''' collection. Items are Object, so = is a late-bound comparison. Returns False when nothing
    ''' matches.
    ''' </summary>
    Public Function ProfileExists(Name As String) As Boolean
        Dim List As ArrayList = GetAvailableConnections()
        For Each str As Object In List
            If str = Name Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the entry itself, so changes made through it show in the shared collection. Returns
    ''' Nothing when no name matches.
    ''' </summary>
    Public Function ReturnConnection(Name As String) As ConnectionSchema
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case Else
                        Return XCON
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Precedence: DSN first, then the literal name "SQLCE", then Database, then Name itself. For
    ''' "Sales" with an empty DSN and Database "Prod" the result is "Prod"; with both empty it is
    ''' "Sales". Returns Nothing when no entry matches.
    ''' </summary>
    Public Function ReturnDatabase(Name As String) As String
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case Else
                        If Not XCON.DConnection.DSN = "" Then
                            Return XCON.DConnection.DSN
                        End If
                        If Name = "SQLCE" Then
                            Return "SQLCE"
                        End If
                        If XCON.DConnection.Database = "" Then
                            Return Name
                        Else
                            Return XCON.DConnection.Database
                        End If
                End Select
            End If
        Next
    End Function

    ''' <summary>
    ''' Stores a copy of the table's structure and rows on the entry named by [Alias], so later
    ''' edits to the caller's table do not reach Result. Only the first match is updated, and
    ''' nothing happens when none match.
    ''' </summary>
    Public Sub UpdateResults(Table As DataTable)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = [Alias] Then
                Select Case True
                    Case Else
                        XCON.Result = Table.Copy
                        Exit For
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Works like UpdateResults but fills SummaryResult, again with a copy on the first entry named
    ''' by [Alias].
    ''' </summary>
    Public Sub UpdateSummaryResults(Table As DataTable)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = [Alias] Then
                XCON.SummaryResult = Table.Copy
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies into ResultFiltered on the [Alias] entry; the caller's table stays independent of the
    ''' stored one.
    ''' </summary>
    Public Sub UpdateResultsFiltered(Table As DataTable)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = [Alias] Then
                Select Case True
                    Case Else
                        XCON.ResultFiltered = Table.Copy
                        Exit For
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies into SummaryResultFiltered on the first [Alias] match.
    ''' </summary>
    Public Sub UpdateSummaryResultsFiltered(Table As DataTable)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = [Alias] Then
                Select Case True
                    Case Else
                        XCON.SummaryResultFiltered = Table.Copy
                        Exit For
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Explicit-name overload. Exit Sub has the same effect as Exit For here, since nothing follows
    ''' the loop.
    ''' </summary>
    Public Sub UpdateResults(Table As DataTable, Name As String)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then

                XCON.Result = Table.Copy
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores a copy in SummaryResult of the first entry named Name; no match leaves every entry
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateSummaryResults(Table As DataTable, Name As String)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case Else
                        XCON.SummaryResult = Table.Copy
                        Exit For
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores a copy in ResultFiltered of the first entry named Name, compared case-insensitively.
    ''' </summary>
    Public Sub UpdateResultsFiltered(Table As DataTable, Name As String)
        For Each XCON As ConnectionSchema In Connections
            If XCON.ConnectionName = Name Then
                Select Case True
                    Case Else
                        XCON.ResultFiltered = Table.Copy
                        Exit For
                End Select
            End If
        Next
    End Sub


End Class
End Namespace
