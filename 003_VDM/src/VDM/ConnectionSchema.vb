' Holds the state of one named database connection and turns query results into DataTables.
' InitializeCommands builds provider-specific command and adapter pairs,
' InitializeCommandsConnection binds them to the connection, and InitializeCommandString loads
' their SQL; these run in that order before FillSummary runs a command into a table or into the
' shared results set. FillData flattens a multidimensional result: the first axis becomes a
' ColGroup tree and every later axis a RowGroup tree. CreateColumns and CreateRows then add one
' text column per level, measure columns follow last, and the FillPos family walks both trees to
' emit rows, taking cell values through the shared ActiveCellPosition cursor. DrillDown posts a
' JSON request over the connection and maps the reply into rows. Option Compare Text makes every =
' and <> between strings here ignore case, including the connection-type tests and the caption and
' name matches.
Option Compare Text
Imports Newtonsoft.Json
Imports System.Text.RegularExpressions
Namespace VDM
''' <summary>
''' Logging and FillData's group-tree assignment use the instance that
''' AdminConnections.ReturnConnection gives for ConnectionName, not necessarily Me, so the name must
''' be registered for those paths to work.
''' </summary>
Public Class ConnectionSchema
    'Connection 
    Private _STR_ConnectionName As String = ""
    ''' <summary>
    ''' Unfiltered and filtered schema tables come in pairs, each exposed through a property with
    ''' the same stem further down; nothing in this class fills or derives them, so callers keep
    ''' each pair consistent.
    ''' </summary>
    Private _DT_SchemaTables As New DataTable
    Private _DT_SchemaTablesFiltered As DataTable = New DataTable
    Private _DT_SchemaViews As New DataTable
    Private _DT_SchemaViewsFiltered As DataTable = New DataTable
    ''' <summary>
    ''' Starts as a fresh DatabaseConnection, so Type holds that class's default until DConnection
    ''' is assigned; every provider branch below reads Type from this object.
    ''' </summary>
    Private _DConnection As DatabaseConnection = New DatabaseConnection
    Private _DT_SchemaColumns As DataTable = New DataTable
    ''' <summary>
    ''' Unlike its sibling tables this one has no initialiser and starts as Nothing, so readers of
    ''' SchemaColumnsFiltered must expect Nothing until a caller assigns a table.
    ''' </summary>
    Private _DT_SchemaColumnsFiltered As DataTable
    'Optimize Performance
    Private _Cmd_Fill As Object
    Private _DA_Fill As Object
    Private _Cmd_FillSummary As Object
    Private _DA_FillSummary As Object
    ''' <summary>
    ''' Only used on the ADO path: holds the ADODB recordset produced by executing the summary
    ''' command, which an OleDb adapter then copies into a DataTable.
    ''' </summary>
    Private _RecordSet As Object
    ''' <summary>
    ''' Detail and summary results, each with a filtered companion, start as empty tables and are
    ''' only stored here; FillSummary with a query writes to AdminConnections.Results() rather than
    ''' to these.
    ''' </summary>
    Private _DS_Result As DataTable = New DataTable
    Private _DS_Result_Filtered As DataTable = New DataTable
    Private SummaryResult_ As DataTable = New DataTable
    Private SummaryfilteredResult As DataTable = New DataTable
    Private _STR_Query As String = ""
    Private _STR_Where As String = ""
    Private _STR_Linkstmt As String
    Private _STR_TableName As String = ""
    ''' <summary>
    ''' Created with the table name Descriptions; replacing it through the Descriptions property
    ''' drops that name unless the new table carries one of its own.
    ''' </summary>
    Private _DT_Descriptions As DataTable = New DataTable With {.TableName = "Descriptions"}
    Private _LB_IsFACS As Boolean = False
    Private _STR_ConnectionError As String
    Private _LST_STR_TableList As New List(Of String)
    Private _INT_ConnectionAttempts As Integer = 1
    Private _INT_Status As Integer = 39
    ''' <summary>
    ''' Backs HistoricalLinks and starts as an empty list rather than Nothing, so callers can add
    ''' links at once.
    ''' </summary>
    Private _LST_VDMTableLink As New List(Of VDMTableLink)
    Private _DT_SchemaTable As DataTable = New DataTable()
    ''' <summary>
    ''' The row and column group trees start as Nothing; in this class only FillData assigns them,
    ''' on the registered connection, after a result has been built.
    ''' </summary>
    Private _LST_DSRowgroup As List(Of RowGroup)
    Private _STR_Cube As String = ""
    Private _FileDataInfo As FileTable
    Private _LST_DSColGroups As List(Of ColGroup)
    ''' <summary>
    ''' The cookie container, handler, client and last response are only stored and exposed through
    ''' properties; no method in this class creates them or sends requests through them.
    ''' </summary>
    Private _CookieContainer As System.Net.CookieContainer
    Private _Handler As System.Net.Http.HttpClientHandler
    Private _OpenResponse As System.Net.Http.HttpResponseMessage
    Private _Client As System.Net.Http.HttpClient
    Private _ExplicitLinking As Boolean
    Private _SortStatement As String
    Private _FromStatement As String
    Private _VDMSearchString As String
    Private _FilterStatement As String
    ''' <summary>
    ''' FilterStatement, VDMSearchString, FromStatement and SortStatement have backing fields
    ''' without initialisers, so they read Nothing until set, whereas Query, Where and StrTableName
    ''' start as empty strings.
    ''' </summary>
    Public Property FilterStatement As String
        Get
            Return _FilterStatement
        End Get
        Set(value As String)
            _FilterStatement = value
        End Set
    End Property
    Public Property VDMSearchString As String
        Get
            Return _VDMSearchString
        End Get
        Set(value As String)
            _VDMSearchString = value
        End Set
    End Property
    Public Property FromStatement As String
        Get
            Return _FromStatement
        End Get
        Set(value As String)
            _FromStatement = value
        End Set
    End Property
    Public Property SortStatement As String
        Get
            Return _SortStatement
        End Get
        Set(value As String)
            _SortStatement = value
        End Set
    End Property
    Public Property ExplicitLinking As Boolean
        Get
            Return _ExplicitLinking
        End Get
        Set(value As Boolean)
            _ExplicitLinking = value
        End Set
    End Property
    ''' <summary>
    ''' Auto-implemented with no initialiser, so unlike TableList and HistoricalLinks this list is
    ''' Nothing until a caller assigns one.
    ''' </summary>
    Public Property AvailableSchemas As List(Of String)
    Public Property client As System.Net.Http.HttpClient
        Get
            Return _Client
        End Get
        Set(value As System.Net.Http.HttpClient)
            _Client = value
        End Set
    End Property
    Public Property openResponse As System.Net.Http.HttpResponseMessage
        Get
            Return _OpenResponse
        End Get
        Set(value As System.Net.Http.HttpResponseMessage)
            _OpenResponse = value
        End Set
    End Property
    Public Property handler As System.Net.Http.HttpClientHandler
        Get
            Return _Handler
        End Get
        Set(value As System.Net.Http.HttpClientHandler)
            _Handler = value
        End Set
    End Property
    Public Property cookieContainer As System.Net.CookieContainer
        Get
            Return _CookieContainer
        End Get
        Set(value As System.Net.CookieContainer)
            _CookieContainer = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this replaces the backing list; references a caller obtained earlier keep pointing
    ''' at the old list.
    ''' </summary>
    Public Property HistoricalLinks As List(Of VDMTableLink)
        Get
            Return _LST_VDMTableLink
        End Get
        Set(value As List(Of VDMTableLink))
            _LST_VDMTableLink = value
        End Set
    End Property
    Public Property DSRowGroup As List(Of RowGroup)
        Get
            Return _LST_DSRowgroup
        End Get
        Set(value As List(Of RowGroup))
            _LST_DSRowgroup = value
        End Set
    End Property
    Public Property DSColGroups As List(Of ColGroup)
        Get
            Return _LST_DSColGroups
        End Get
        Set(value As List(Of ColGroup))
            _LST_DSColGroups = value
        End Set
    End Property
    Public Property DataFileInfo As FileTable
        Get
            Return _FileDataInfo
        End Get
        Set(value As FileTable)
            _FileDataInfo = value
        End Set
    End Property
    Public Property Cube As String
        Get
            Return _STR_Cube
        End Get
        Set(value As String)
            _STR_Cube = value
        End Set
    End Property
    Public Property SchemaTable As DataTable
        Get
            Return _DT_SchemaTable
        End Get
        Set(value As DataTable)
            _DT_SchemaTable = value
        End Set
    End Property
    Public Property Status As Integer
        Get
            Return _INT_Status
        End Get
        Set(value As Integer)
            _INT_Status = value
        End Set
    End Property
    Public Property ConnectionAttempts As Integer
        Get
            Return _INT_ConnectionAttempts
        End Get
        Set(value As Integer)
            _INT_ConnectionAttempts = value
        End Set
    End Property
    ''' <summary>
    ''' The getter hands out the live list, so entries added by a caller are visible to everyone
    ''' holding this instance; the setter swaps in a new list object.
    ''' </summary>
    Public Property TableList As List(Of String)
        Get
            Return _LST_STR_TableList
        End Get
        Set(value As List(Of String))
            _LST_STR_TableList = value
        End Set
    End Property
    Public Property ConnectionError As String
        Get
            Return _STR_ConnectionError
        End Get
        Set(value As String)
            _STR_ConnectionError = value
        End Set
    End Property
    Public Property ConnectionIsFACS As Boolean
        Get
            Return _LB_IsFACS
        End Get
        Set(value As Boolean)
            _LB_IsFACS = value
        End Set
    End Property
    Public Property Descriptions As DataTable
        Get
            Return _DT_Descriptions
        End Get
        Set(value As DataTable)
            _DT_Descriptions = value
        End Set
    End Property
    Public Property StrTableName As String
        Get
            Return _STR_TableName
        End Get
        Set(value As String)
            _STR_TableName = value
        End Set
    End Property
    ''' <summary>
    ''' The backing field has no initialiser, so this reads Nothing until set.
    ''' </summary>
    Public Property LinkStmt As String
        Get
            Return _STR_Linkstmt
        End Get
        Set(value As String)
            _STR_Linkstmt = value
        End Set
    End Property
    Public Property Query As String
        Get
            Return _STR_Query
        End Get
        Set(value As String)
            _STR_Query = value
        End Set
    End Property
    Public Property Where As String
        Get
            Return _STR_Where
        End Get
        Set(value As String)
            _STR_Where = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses a detail command and adapter pair and a summary pair according to DConnection.Type,
    ''' with the type tests ignoring case. Except for ADO, each adapter is constructed around its
    ''' command, so later setting CommandText is enough for Fill to run the new SQL. A type with no
    ''' branch, or the SQLAzure branch, leaves all four fields unchanged, which on a new instance
    ''' means Nothing. Call this before InitializeCommandsConnection.
    ''' </summary>
    Sub InitializeCommands()
        Dim STR_ConnectionType As String = _DConnection.Type
        If STR_ConnectionType = "Oracle" Then
            _Cmd_Fill = New Odbc.OdbcCommand
            _DA_Fill = New Odbc.OdbcDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Odbc.OdbcCommand
            _DA_FillSummary = New Odbc.OdbcDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "OracleManaged" Then
            _Cmd_Fill = New Oracle.ManagedDataAccess.Client.OracleCommand
            _DA_Fill = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Oracle.ManagedDataAccess.Client.OracleCommand
            _DA_FillSummary = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "SQLServer" Then
            _Cmd_Fill = New Odbc.OdbcCommand
            _DA_Fill = New Odbc.OdbcDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Odbc.OdbcCommand
            _DA_FillSummary = New Odbc.OdbcDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "MongoDB" Then
            _Cmd_Fill = New U2.Data.Client.U2Command
            _DA_Fill = New U2.Data.Client.U2DataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New U2.Data.Client.U2Command
            _DA_FillSummary = New U2.Data.Client.U2DataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "FormatJSON" Then
            _Cmd_Fill = New Odbc.OdbcCommand
            _DA_Fill = New Odbc.OdbcDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Odbc.OdbcCommand
            _DA_FillSummary = New Odbc.OdbcDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "ODBC" Then
            _Cmd_Fill = New Odbc.OdbcCommand
            _DA_Fill = New Odbc.OdbcDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Odbc.OdbcCommand
            _DA_FillSummary = New Odbc.OdbcDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "OLEDB" Then
            _Cmd_Fill = New OleDb.OleDbCommand
            _DA_Fill = New OleDb.OleDbDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New OleDb.OleDbCommand
            _DA_FillSummary = New OleDb.OleDbDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "OLEDBTimber" Then
            _Cmd_Fill = New OleDb.OleDbCommand
            _DA_Fill = New OleDb.OleDbDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New OleDb.OleDbCommand
            _DA_FillSummary = New OleDb.OleDbDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "SQLClient" Then
            _Cmd_Fill = New Data.SqlClient.SqlCommand
            _DA_Fill = New Data.SqlClient.SqlDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Data.SqlClient.SqlCommand
            _DA_FillSummary = New Data.SqlClient.SqlDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "Cache" Then
            _Cmd_Fill = New InterSystems.Data.CacheClient.CacheCommand
            _DA_Fill = New InterSystems.Data.CacheClient.CacheDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New InterSystems.Data.CacheClient.CacheCommand
            _DA_FillSummary = New InterSystems.Data.CacheClient.CacheDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "IRIS" Then
            _Cmd_Fill = New InterSystems.Data.IRISClient.IRISCommand
            _DA_Fill = New InterSystems.Data.IRISClient.IRISDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New InterSystems.Data.IRISClient.IRISCommand
            _DA_FillSummary = New InterSystems.Data.IRISClient.IRISDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "SQLRead" Then
            _Cmd_Fill = New Data.SqlClient.SqlCommand
            _DA_Fill = New Data.SqlClient.SqlDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New Data.SqlClient.SqlCommand
            _DA_FillSummary = New Data.SqlClient.SqlDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "SQLAzure" Then
        ElseIf STR_ConnectionType = "Artemis" Then
            _Cmd_Fill = New InterSystems.Data.IRISClient.IRISCommand
            _DA_Fill = New InterSystems.Data.IRISClient.IRISDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New InterSystems.Data.IRISClient.IRISCommand
            _DA_FillSummary = New InterSystems.Data.IRISClient.IRISDataAdapter(_Cmd_FillSummary)
        ElseIf STR_ConnectionType = "ADO" Then
            ' ADO works through a recordset: the ADODB commands are executed directly, and the
            ' OleDb adapters are created without a select command because they only copy the
            ' returned recordset into a DataTable. adCmdText marks the command text as a literal
            ' SQL statement.
            _RecordSet = New ADODB.Recordset()
            _Cmd_Fill = New ADODB.Command()
            _Cmd_FillSummary = New ADODB.Command()
            _Cmd_Fill.CommandType = ADODB.CommandTypeEnum.adCmdText
            _Cmd_FillSummary.CommandType = ADODB.CommandTypeEnum.adCmdText
            _DA_Fill = New OleDb.OleDbDataAdapter()
            _DA_FillSummary = New OleDb.OleDbDataAdapter()
        ElseIf STR_ConnectionType = "MySQLConnector" Then
            _Cmd_Fill = New MySql.Data.MySqlClient.MySqlCommand
            _DA_Fill = New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd_Fill)
            _Cmd_FillSummary = New MySql.Data.MySqlClient.MySqlCommand
            _DA_FillSummary = New MySql.Data.MySqlClient.MySqlDataAdapter(_Cmd_FillSummary)
        End If
        ' Written even when no branch matched, so this log entry does not prove that command
        ' objects exist.
        VDMLog(LogID, LogContext, "Fill Commands created", False, "InitializeCommands", "INFO", 32481, AdminConnections.ReturnConnection(_STR_ConnectionName))
    End Sub
    ''' <summary>
    ''' Runs ALTER SESSION SET NLS_COMP=LINGUISTIC on the current connection so that the session
    ''' compares strings linguistically. The connection must already be an open connection from the
    ''' Oracle managed driver. A failed cast, a closed connection or a server error is caught and
    ''' only logged, so callers cannot tell whether the setting took effect.
    ''' </summary>
    Sub SetNLSFormat()
        Try
            VDMLog(LogID, LogContext, "Set NLSFormat", False, "SetNLSFormat", "INFO", 32485, AdminConnections.ReturnConnection(_STR_ConnectionName))
            Dim NLSStatement As String = "ALTER SESSION SET NLS_COMP=LINGUISTIC"
            Dim NLSCommand As New Oracle.ManagedDataAccess.Client.OracleCommand(NLSStatement, CType(_DConnection.Connection, Oracle.ManagedDataAccess.Client.OracleConnection))
            Dim NLSResult As Integer = NLSCommand.ExecuteNonQuery()
        Catch ex As Exception
            VDMLog(LogID, LogContext, "Set NLSFormat-Failed", False, "SetNLSFormat", "ERROR", 32484, AdminConnections.ReturnConnection(_STR_ConnectionName))
        End Try
    End Sub
    ''' <summary>
    ''' Binds both commands to the live connection object. It must run after InitializeCommands has
    ''' created them and after DConnection.Connection exists, or the member access fails. ADO
    ''' commands only get the connection. SQLRead, FormatString, FormatSharepoint, Artemis and
    ''' SQLAzure are skipped because InitializeCommandString replaces their command fields with
    ''' query text.
    ''' </summary>
    Sub InitializeCommandsConnection()
        If _DConnection.Type = "ADO" Then
            _Cmd_Fill.Connection = _DConnection.Connection
            _Cmd_FillSummary.Connection = _DConnection.Connection
        ElseIf _DConnection.Type <> "SQLRead" AndAlso _DConnection.Type <> "FormatString" AndAlso
        _DConnection.Type <> "FormatSharepoint" AndAlso _DConnection.Type <> "Artemis" AndAlso _DConnection.Type <> "SQLAzure" Then
            _Cmd_FillSummary.Connection = _DConnection.Connection
            ' A CommandTimeout of 0 lets an ADO.NET command wait without limit, so long-running
            ' summary and detail queries are not ended by the provider's default timeout.
            _Cmd_FillSummary.CommandTimeout = 0
            _Cmd_Fill.Connection = _DConnection.Connection
            _Cmd_Fill.CommandTimeout = 0
        End If
        VDMLog(LogID, LogContext, "Fill Commands Connected", False, "InitializeCommandsConnection", "INFO", 32482, AdminConnections.ReturnConnection(_STR_ConnectionName))
    End Sub
    ''' <summary>
    ''' Loads the detail and summary SQL. For ADO and for every provider that has a real command
    ''' object, the text goes into CommandText, which the adapters use on Fill. For SQLRead,
    ''' Artemis, FormatString, FormatSharepoint and SQLAzure the command fields are overwritten with
    ''' the query strings themselves, discarding any command object InitializeCommands made, so
    ''' CmdFill and CmdFillSummary then return a String.
    ''' </summary>
    Sub InitializeCommandString(DetailQuery As String, SummaryQuery As String)
        If DConnection.Type = "ADO" Then
            _Cmd_FillSummary.CommandText = SummaryQuery
            _Cmd_Fill.CommandText = DetailQuery
        ElseIf DConnection.Type = "SQLRead" Then
            _Cmd_Fill = DetailQuery
            _Cmd_FillSummary = SummaryQuery
        ElseIf DConnection.Type = "Artemis" Then
            _Cmd_Fill = DetailQuery
            _Cmd_FillSummary = SummaryQuery
        ElseIf DConnection.Type = "FormatString" Then
            _Cmd_Fill = DetailQuery
            _Cmd_FillSummary = SummaryQuery
        ElseIf DConnection.Type = "FormatSharepoint" Then
            _Cmd_Fill = DetailQuery
            _Cmd_FillSummary = SummaryQuery
        ElseIf DConnection.Type = "SQLAzure" Then
            _Cmd_Fill = DetailQuery
            _Cmd_FillSummary = SummaryQuery
        Else
            _Cmd_FillSummary.CommandText = SummaryQuery
            _Cmd_Fill.CommandText = DetailQuery
        End If
        VDMLog(LogID, LogContext, "Fill Commands initialized", False, "InitializeCommandString", "INFO", 32483, AdminConnections.ReturnConnection(_STR_ConnectionName))
    End Sub
    ''' <summary>
    ''' Returns the member whose text equals NodeID. The first pass rewrites Variable to member
    ''' before comparing and the second rewrites member back to Variable, so either name finds an
    ''' entry whose text is either one, with member preferred. Any other ID is searched twice
    ''' unchanged. An empty array returns Nothing.
    ''' </summary>
    Private Function GetNodeByID(MemberInfo As SeeQueryResults.MemberInfo(), NodeID As String) As SeeQueryResults.MemberInfo
        For I As Integer = 0 To MemberInfo.Count - 1
            If NodeID = "Variable" Then
                NodeID = "member"
            End If
            If MemberInfo(I).text = NodeID Then
                Return MemberInfo(I)
            End If
        Next
        For I As Integer = 0 To MemberInfo.Count - 1
            If NodeID = "member" Then
                NodeID = "Variable"
            End If
            If MemberInfo(I).text = NodeID Then
                Return MemberInfo(I)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches on upper-cased IDs, so the comparison ignores case. Returns Nothing when nothing
    ''' matches, and callers then skip the column member or take the headline or
    ''' cache-out-of-sync paths.
    ''' </summary>
    Private Function GetNodeLevelByID(MemberInfo As SeeQueryResults.MemberInfo(), NodeID As String) As SeeQueryResults.MemberInfo
        For I As Integer = 0 To MemberInfo.Count - 1
            ' Both sides are upper-cased before their prefix is removed, so a stored h:[X] and a
            ' requested d:[x] both reduce to [X] and match.
            If MemberInfo(I)._ID.ToUpper.Replace("H:", "") = NodeID.ToUpper.Replace("D:", "") Then
                Return MemberInfo(I)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Flattens a multidimensional result in five stages. It builds a ColGroup tree from the first
    ''' axis and a RowGroup tree from every later axis, collecting measure names along the way. It
    ''' adds one String column per level name and one Decimal column per measure. FillPos emits the
    ''' rows while consuming cell values, and FormatDataType retypes the columns. The trees are
    ''' stored on the registered connection; a transposed result is then reshaped. Exceptions are
    ''' logged and rethrown.
    ''' </summary>
    Private Function FillData(ByVal QueryResult As SeeQueryResults.MDXQueryResult, ByVal Cube As String) As DataTable
        Try
            ' ActiveCellPosition is the shared cursor into the cell array that every Fill helper
            ' advances; it must restart at 0 for each result, or the first rows would read cells
            ' from wherever the previous call stopped.
            ActiveCellPosition = 0
            Dim dtTable As New DataTable()
            ' Looked up once and used for the error logs and for storing the finished group trees.
            Dim CON As ConnectionSchema = AdminConnections.ReturnConnection(_STR_ConnectionName)
            Dim DataItems As New List(Of SeeDataItem)
            Dim ColGroups As New List(Of ColGroup)
            Dim RowGroupList As New List(Of RowGroup)
            Dim Measures As New List(Of String)
            Dim Transposed As Boolean
            Dim tmp = QueryResult.AxesInfo
            ' AxesInfo(2) holds the row-level text; IsTransposed treats it as transposed when it
            ' has no d: marker but does contain a hyphen. AndAlso prevents indexing when AxesInfo
            ' is missing, so the check below can return an empty table; when AxesInfo is present
            ' it needs at least three entries.
            Transposed = tmp IsNot Nothing AndAlso IsTransposed(tmp(2).Text)
            If QueryResult.AxesInfo Is Nothing Then
                VDMLog(LogID, LogContext, "No data found.", False, "", "ERROR", 33353, CON)
                VDMLog(LogID, LogContext, Cube, False, "", "ERROR", 33354, CON)
                Return dtTable
            Else
                Dim rownodes As List(Of String)
                ' rownodes lists the row-axis level names in depth order, read from axis 1 when
                ' transposed and from axis 2 otherwise. Entry n is used as the level column for a
                ' row created at depth n when its member is missing from the tuple's member info.
                If Transposed Then
                    rownodes = GetLevelNodes(tmp(1).Text)
                Else
                    rownodes = GetLevelNodes(tmp(2).Text)
                End If
                'Extract Columns
                Dim axisScan As String = ""
                ' axisScan is empty only on the first pass, so the first axis is always read as
                ' columns, and every later axis is read as rows into the same RowGroupList.
                For Each axis1 As SeeQueryResults.Axis In QueryResult.Result.Axes
                    If axisScan = "" Then
                        Dim ColumnTupleCount As Integer = 0
                        For Each Tuple As SeeQueryResults.Tuple In axis1.Tuples
                            ' Members are walked from last to first: the last member of a tuple
                            ' becomes the outermost group and each earlier member nests under the
                            ' one after it. For a tuple (A, B, C), C is top level, B is placed at
                            ' depth 1 under C and A at depth 2 under B.
                            For TupleID As Integer = (Tuple.Members.Count) - 1 To 0 Step -1
                                If TupleID = (Tuple.Members.Count) - 1 Then
                                    ' On the column axis a member without a matching member-info
                                    ' entry is skipped entirely, and so are any children that
                                    ' would need it as a parent.
                                    Dim LastNode As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Tuple.Members(TupleID)._ID)
                                    If LastNode Is Nothing Then Continue For
                                    ' A member that has a level name, or whose dimension is
                                    ' neither empty nor Dimension, is a real column member;
                                    ' anything else counts as a measure and only adds its text to
                                    ' Measures, once.
                                    If LastNode.levelName <> "" Then
                                        Dim MMBR = Tuple.Members(TupleID)
                                        Dim ColID As String = MMBR.Name & MMBR._ID
                                        ' Column groups are keyed by member name plus ID, so the
                                        ' same member reached from several tuples yields one
                                        ' top-level group.
                                        If DoesColGroupExists(ColGroups, ColID, ColumnTupleCount) Then
                                        Else
                                            Dim ColGroup As New ColGroup
                                            ColGroup._ID = MMBR.Name & MMBR._ID
                                            ColGroup.Index = ColumnTupleCount
                                            ColGroup.DisplayName = MMBR.Name
                                            ColGroup.Caption = MMBR.Name
                                            ColGroup.Group = ColID
                                            ColGroup.ColValues = New List(Of ColGroup)
                                            ColGroup.MKey = LastNode.memberKey
                                            ' Name holds the member's level name; CreateColumns
                                            ' turns it into a table column, and the Fill helpers
                                            ' look up that column's ordinal through it.
                                            ColGroup.Name = GetNodeLevel(Tuple.MemberInfo, MMBR._ID)
                                            ColGroups.Add(ColGroup)
                                        End If
                                    Else
                                        If LastNode.dimName <> "Dimension" AndAlso LastNode.dimName <> "" Then
                                            Dim MMBR = Tuple.Members(TupleID)
                                            Dim ColID As String = MMBR.Name & MMBR._ID
                                            If DoesColGroupExists(ColGroups, ColID, ColumnTupleCount) Then
                                            Else
                                                Dim ColGroup As New ColGroup
                                                ColGroup._ID = MMBR.Name & MMBR._ID
                                                ColGroup.Index = ColumnTupleCount
                                                ColGroup.DisplayName = MMBR.Name
                                                ColGroup.Caption = MMBR.Name
                                                ColGroup.Group = ColID
                                                ColGroup.ColValues = New List(Of ColGroup)
                                                ColGroup.MKey = LastNode.memberKey
                                                ColGroup.Name = GetNodeLevel(Tuple.MemberInfo, MMBR._ID)
                                                ColGroups.Add(ColGroup)
                                            End If
                                        Else
                                            If Not Measures.Contains(LastNode.text) Then
                                                Measures.Add(LastNode.text)
                                            End If
                                        End If
                                    End If
                                Else
                                    Dim LastNode As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Tuple.Members(TupleID)._ID)
                                    If LastNode Is Nothing Then Continue For
                                    If LastNode.levelName <> "" Then
                                        ' ColLevel is this member's depth: 0 for the last member,
                                        ' 1 for the one before it, and so on. The parent is the
                                        ' next member in the tuple, searched one level higher with
                                        ' RecColgroup; if no parent group is found, this member
                                        ' adds nothing.
                                        Dim ColLevel As Integer = (((Tuple.Members.Count) - 1) - TupleID)
                                        Dim Member1 As SeeQueryResults.Member = Tuple.Members(TupleID)
                                        Dim Member2 As SeeQueryResults.Member = Tuple.Members(TupleID + 1)
                                        Dim Node As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Member2._ID)
                                        Dim STR_ColGroup As String = Member2.Name & Member2._ID
                                        Dim ColGroup As ColGroup = RecColgroup(ColGroups, STR_ColGroup, (ColLevel - 1), (ColGroups.Count) - 1)
                                        If ColGroup IsNot Nothing Then
                                            Dim STR_SubColGroup As String = Member1.Name & Member1._ID
                                            ' A sub-group is created only once per parent; later
                                            ' tuples with the same path reuse it.
                                            Dim SubColGroup As ColGroup = RecColgroup(ColGroup.ColValues, STR_SubColGroup, 0, (ColGroup.ColValues.Count) - 1)

                                            If SubColGroup Is Nothing Then
                                                Dim SCG As New ColGroup
                                                SCG._ID = Member1.Name & Member1._ID
                                                SCG.Index = ColumnTupleCount
                                                SCG.DisplayName = Member1.Name
                                                SCG.Caption = Member1.Name
                                                SCG.Group = STR_SubColGroup
                                                SCG.ColValues = New List(Of ColGroup)
                                                SCG.Name = GetNodeLevel(Tuple.MemberInfo, Member1._ID)
                                                SCG.MKey = LastNode.memberKey
                                                ColGroup.ColValues.Add(SCG)
                                            End If
                                        End If
                                    Else
                                        If LastNode.dimName <> "Dimension" AndAlso LastNode.dimName <> "" Then
                                            Dim ColLevel As Integer = (((Tuple.Members.Count) - 1) - TupleID)
                                            Dim Member1 As SeeQueryResults.Member = Tuple.Members(TupleID)
                                            Dim Member2 As SeeQueryResults.Member = Tuple.Members(TupleID + 1)
                                            Dim Node As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Member2._ID)
                                            Dim STR_ColGroup As String = Member2.Name & Member2._ID
                                            Dim ColGroup As ColGroup = RecColgroup(ColGroups, STR_ColGroup, (ColLevel - 1), (ColGroups.Count) - 1)
                                            If ColGroup IsNot Nothing Then
                                                Dim STR_SubColGroup As String = Member1.Name & Member1._ID
                                                Dim SubColGroup As ColGroup = RecColgroup(ColGroup.ColValues, STR_SubColGroup, 0, (ColGroup.ColValues.Count) - 1)
                                                If SubColGroup Is Nothing Then
                                                    Dim SCG As New ColGroup
                                                    SCG._ID = Member1.Name & Member1._ID
                                                    SCG.Index = ColumnTupleCount
                                                    SCG.DisplayName = Member1.Name
                                                    SCG.Caption = Member1.Name
                                                    SCG.Group = STR_SubColGroup
                                                    SCG.ColValues = New List(Of ColGroup)
                                                    SCG.Name = GetNodeLevel(Tuple.MemberInfo, Member1._ID)
                                                    SCG.MKey = LastNode.memberKey
                                                    ColGroup.ColValues.Add(SCG)
                                                End If
                                            End If
                                        Else
                                            If Not Measures.Contains(LastNode.text) Then
                                                Measures.Add(LastNode.text)
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next
                    Else
                        ' RowTupleCount numbers the row-axis tuples and becomes each row group's
                        ' Index. DoesRowGroupExists needs both ID and Index to match, so a
                        ' top-level member repeated in several tuples gets a separate group for
                        ' each tuple rather than one merged group.
                        Dim RowTupleCount As Integer = 0
                        For Each Tuple As SeeQueryResults.Tuple In axis1.Tuples
                            For TupleID As Integer = ((Tuple.Members.Count) - 1) To 0 Step -1
                                If TupleID = (Tuple.Members.Count) - 1 Then
                                    Dim LastNode As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Tuple.Members(TupleID)._ID)
                                    ' In a transposed result every tuple's last node becomes a
                                    ' top-level row group that uses its text as name and key,
                                    ' without a duplicate check; LastNode must not be Nothing on
                                    ' this path.
                                    If Transposed Then
                                        Dim RowGroup As New RowGroup
                                        RowGroup._ID = LastNode._ID
                                        RowGroup.Index = RowTupleCount
                                        RowGroup.DisplayName = LastNode.text
                                        RowGroup.Caption = LastNode.text
                                        RowGroup.Group = LastNode.text
                                        RowGroup.RowValues = New List(Of RowGroup)
                                        RowGroup.Name = LastNode.text
                                        RowGroup.MKey = LastNode.text
                                        RowGroupList.Add(RowGroup)
                                    Else
                                        ' A member missing from the tuple's member info is logged
                                        ' as cache out of sync together with the tuple's level
                                        ' names. A row group is still built from the raw member,
                                        ' placed in the first row-level column, and left without a
                                        ' member key.
                                        If LastNode Is Nothing Then
                                            Dim MMBR = Tuple.Members(TupleID)
                                            Dim RowID As String = MMBR._ID
                                            If DoesRowGroupExists(RowGroupList, RowID, RowTupleCount) Then
                                            Else
                                                VDMLog(LogID, LogContext, "", False, "", "INFO", 33350, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                Dim CacheTupleInfo As String = ""
                                                For I As Integer = 0 To Tuple.MemberInfo.Count - 1
                                                    CacheTupleInfo &= Tuple.MemberInfo(I).levelName & "-"
                                                Next
                                                VDMLog(LogID, LogContext, "Cache Out Of Sync " & CacheTupleInfo, False, "", "INFO", 33351, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                VDMLog(LogID, LogContext, "Create Row " & Tuple.Members(TupleID).Name, False, "", "INFO", 33352, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                Dim RowGroup As New RowGroup
                                                RowGroup._ID = MMBR._ID
                                                RowGroup.Index = RowTupleCount
                                                RowGroup.DisplayName = MMBR.Name
                                                RowGroup.Caption = MMBR.Name
                                                RowGroup.Group = MMBR.Name
                                                RowGroup.RowValues = New List(Of RowGroup)
                                                RowGroup.Name = rownodes(0)
                                                RowGroupList.Add(RowGroup)
                                            End If
                                        Else
                                            If LastNode.levelName <> "" Then
                                                Dim MMBR = Tuple.Members(TupleID)
                                                Dim RowID As String = MMBR._ID
                                                If DoesRowGroupExists(RowGroupList, RowID, RowTupleCount) Then
                                                Else
                                                    Dim RowGroup As New RowGroup
                                                    RowGroup._ID = LastNode._ID
                                                    RowGroup.Index = RowTupleCount
                                                    RowGroup.DisplayName = MMBR.Name
                                                    RowGroup.Caption = MMBR.Name
                                                    RowGroup.Group = RowID
                                                    RowGroup.RowValues = New List(Of RowGroup)
                                                    RowGroup.Name = GetNodeLevel(Tuple.MemberInfo, MMBR._ID)
                                                    RowGroup.MKey = LastNode.memberKey
                                                    RowGroupList.Add(RowGroup)
                                                End If
                                            Else
                                                If LastNode.dimName <> "Dimension" AndAlso LastNode.dimName <> "" Then
                                                    Dim MMBR = Tuple.Members(TupleID)
                                                    Dim RowID As String = MMBR._ID
                                                    If DoesRowGroupExists(RowGroupList, RowID, RowTupleCount) Then
                                                    Else
                                                        Dim RowGroup As New RowGroup
                                                        RowGroup._ID = LastNode._ID
                                                        RowGroup.Index = RowTupleCount
                                                        RowGroup.DisplayName = MMBR.Name
                                                        RowGroup.Caption = MMBR.Name
                                                        RowGroup.Group = RowID
                                                        RowGroup.RowValues = New List(Of RowGroup)
                                                        RowGroup.Name = GetNodeLevel(Tuple.MemberInfo, MMBR._ID)
                                                        RowGroup.MKey = LastNode.memberKey
                                                        RowGroupList.Add(RowGroup)
                                                    End If
                                                Else
                                                    If Not Measures.Contains(LastNode.text) Then
                                                        Measures.Add(LastNode.text)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                Else
                                    'Rows                                    
                                    Dim I As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Tuple.Members(TupleID)._ID)
                                    ' Inner member missing from member info: the parent is looked
                                    ' up by ID first and by caption second at the same depth, and
                                    ' a child named after the level at this depth in rownodes is
                                    ' created under it. Without a parent the member is dropped.
                                    If I Is Nothing Then
                                        'is result headline
                                        Dim RowLevel As Integer = (((Tuple.Members.Count) - 1) - TupleID)
                                        Dim Member1 As SeeQueryResults.Member = Tuple.Members(TupleID)
                                        Dim Member2 As SeeQueryResults.Member = Tuple.Members(TupleID + 1)
                                        'get ParentRow/row
                                        Dim ParentRowGroup As RowGroup = GetRowGroup(RowGroupList, Member2._ID, RowLevel - 1, 0)
                                        If ParentRowGroup Is Nothing Then
                                            ParentRowGroup = GetRowGroupByName(RowGroupList, Member2.Name, RowLevel - 1, 0)
                                        End If
                                        If ParentRowGroup IsNot Nothing Then
                                            'GetSubRowGroup
                                            Dim SubRowGroup As RowGroup = GetRowGroup(ParentRowGroup.RowValues, Member1.Name, 0, (ParentRowGroup.RowValues.Count) - 1)
                                            If SubRowGroup Is Nothing Then
                                                VDMLog(LogID, LogContext, "", False, "", "INFO", 33350, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                Dim CacheTupleInfo As String = ""
                                                For CT As Integer = 0 To Tuple.MemberInfo.Count - 1
                                                    CacheTupleInfo &= Tuple.MemberInfo(CT).levelName & "-"
                                                Next
                                                VDMLog(LogID, LogContext, "Cache Out Of Sync " & CacheTupleInfo, False, "", "INFO", 33351, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                VDMLog(LogID, LogContext, "Create Row " & Tuple.Members(TupleID).Name, False, "", "INFO", 33352, AdminConnections.ReturnConnection(_STR_ConnectionName))
                                                Dim RowGr As New RowGroup
                                                RowGr._ID = Member1._ID
                                                RowGr.Index = RowTupleCount
                                                RowGr.DisplayName = Member1.Name
                                                RowGr.Caption = Member1.Name
                                                RowGr.Group = Member1.Name
                                                RowGr.RowValues = New List(Of RowGroup)
                                                RowGr.Name = rownodes(RowLevel)
                                                ParentRowGroup.RowValues.Add(RowGr)
                                            End If
                                        End If
                                    Else
                                        If I.levelName <> "" Then
                                            Dim RowLevel As Integer = (((Tuple.Members.Count) - 1) - TupleID)
                                            Dim Member1 As SeeQueryResults.Member = Tuple.Members(TupleID)
                                            Dim Member2 As SeeQueryResults.Member = Tuple.Members(TupleID + 1)
                                            Dim OriginNode As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Member2._ID)

                                            Dim STR_ColGroup As String = Member2._ID
                                            ' GetRowGroup scans each list from its end, so it
                                            ' finds the group made for the current tuple. With
                                            ' tuples (X, A) and (Y, A), each A gets its own
                                            ' top-level group, and X and Y each attach to the A
                                            ' created in their own tuple.
                                            Dim ParentRowGroup As RowGroup = GetRowGroup(RowGroupList, STR_ColGroup, (RowLevel - 1), (RowGroupList.Count) - 1)
                                            If ParentRowGroup IsNot Nothing Then
                                                Dim STR_SubColGroup As String = Member1._ID
                                                Dim SubRowGroup As RowGroup = GetRowGroup(ParentRowGroup.RowValues, STR_SubColGroup, 0, (ParentRowGroup.RowValues.Count) - 1)
                                                If SubRowGroup Is Nothing Then
                                                    Dim RowGroup As New RowGroup
                                                    RowGroup._ID = I._ID
                                                    RowGroup.Index = RowTupleCount
                                                    RowGroup.DisplayName = Member1.Name
                                                    RowGroup.Caption = Member1.Name
                                                    RowGroup.Group = STR_SubColGroup
                                                    RowGroup.RowValues = New List(Of RowGroup)
                                                    RowGroup.Name = GetNodeLevel(Tuple.MemberInfo, Member1._ID)
                                                    RowGroup.MKey = I.memberKey
                                                    ParentRowGroup.RowValues.Add(RowGroup)
                                                End If
                                            End If
                                        Else
                                            If I.dimName <> "Dimension" AndAlso I.dimName <> "" Then
                                                Dim RowLevel As Integer = (((Tuple.Members.Count) - 1) - TupleID)
                                                Dim Member1 As SeeQueryResults.Member = Tuple.Members(TupleID)
                                                Dim Member2 As SeeQueryResults.Member = Tuple.Members(TupleID + 1)
                                                Dim OriginNode As SeeQueryResults.MemberInfo = GetNodeLevelByID(Tuple.MemberInfo, Member2._ID)
                                                ' For dimension members the parent key is the member
                                                ' name, extended with %20 and the member key when
                                                ' the key differs from the name; name North with key
                                                ' N1 gives North%20N1.
                                                Dim STR_ColGroup As String = Member2.Name
                                                If OriginNode Is Nothing Then
                                                Else
                                                    If OriginNode.memberKey <> STR_ColGroup Then
                                                        STR_ColGroup = STR_ColGroup & "%20" & OriginNode.memberKey
                                                    End If
                                                End If
                                                Dim ParentRowGroup As RowGroup = GetRowGroup(RowGroupList, STR_ColGroup, (RowLevel - 1), (RowGroupList.Count) - 1)
                                                If ParentRowGroup IsNot Nothing Then
                                                    Dim STR_SubColGroup As String = Member1._ID
                                                    Dim SubRowGroup As RowGroup = GetRowGroup(ParentRowGroup.RowValues, STR_SubColGroup, 0, (ParentRowGroup.RowValues.Count) - 1)
                                                    If SubRowGroup Is Nothing Then
                                                        Dim RowGroup As New RowGroup
                                                        RowGroup._ID = I._ID
                                                        RowGroup.Index = RowTupleCount
                                                        RowGroup.DisplayName = Member1.Name
                                                        RowGroup.Caption = Member1.Name
                                                        RowGroup.Group = STR_SubColGroup
                                                        RowGroup.RowValues = New List(Of RowGroup)
                                                        RowGroup.Name = GetNodeLevel(Tuple.MemberInfo, Member1._ID)
                                                        RowGroup.MKey = I.memberKey
                                                        ParentRowGroup.RowValues.Add(RowGroup)
                                                    End If
                                                End If
                                            Else
                                                If Not Measures.Contains(I.text) Then
                                                    Measures.Add(I.text)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' Incremented only after all members of a tuple, so every group
                            ' created from one tuple shares the same Index.
                            RowTupleCount = RowTupleCount + 1
                        Next
                    End If
                    axisScan = "Row"
                Next
                ' Column levels get their String columns before row levels, and a level name
                ' already present is not added again, so each distinct level name maps to exactly
                ' one column.
                dtTable = CreateColumns(dtTable, ColGroups)
                dtTable = CreateRows(dtTable, RowGroupList)
                ' Without any measure in the result, a single default measure column named Anzahl
                ' is added, so every emitted row still takes exactly one cell value.
                If Measures.Count = 0 Then
                    Measures.Add("Anzahl")
                End If
                ' Measure columns are appended after every level column, and the Fill helpers rely
                ' on this by writing measure values into the last Measures.Count columns: with
                ' five level columns and two measures, the values go to ordinals 5 and 6.
                For I As Integer = 0 To Measures.Count - 1
                    dtTable.Columns.Add(New System.Data.DataColumn(Measures.Item(I), GetType(Decimal)))
                Next
                'Fill Dummy data for pos
                dtTable = FillPos(dtTable, ColGroups, RowGroupList, QueryResult.Result.CellData, Measures.Count)
                Dim TotalMeasures As String = ""
                ' FormatDataType returns a new, retyped table, or dtTable itself if retyping
                ' fails.
                dtTable = FormatDataType(dtTable, Measures.Count)
                CON.DSColGroups = ColGroups
                CON.DSRowGroup = RowGroupList
                If Transposed Then
                    Dim dtResult As New DataTable
                    Dim deletemap As New List(Of Integer)
                    ' A column is marked for folding when any row holds an empty value in it;
                    ' DBNull also reads as empty through ToString.
                    For Each rRow As DataRow In dtTable.Rows
                        Dim ColumnPosition As Integer = 0
                        For Each RowObj In rRow.ItemArray
                            If RowObj.ToString = "" Then
                                If Not deletemap.Contains(ColumnPosition) Then
                                    deletemap.Add(ColumnPosition)
                                End If
                            End If
                            ColumnPosition = ColumnPosition + 1
                        Next
                    Next
                    deletemap.Sort()
                    For I As Integer = 0 To dtTable.Columns.Count - 1
                        If Not deletemap.Contains(I) Then
                            dtResult.Columns.Add(dtTable.Columns(I).ColumnName, dtTable.Columns(I).DataType)
                        End If
                    Next
                    ' Engineering Type is added without a type, so it is a String column, and it
                    ' receives the non-empty values from folded columns. With columns Region, M1
                    ' and M2, where row 1 lacks M2 and row 2 lacks M1, both are folded: row 1 gets
                    ' M1's value and row 2 gets M2's. If several folded values are present, the
                    ' rightmost wins.
                    Dim C = dtResult.Columns.Add("Engineering Type")
                    Dim MeasureIndex As Integer = dtResult.Columns("Engineering Type").Ordinal
                    For Each rRow As DataRow In dtTable.Rows
                        Dim ColumnPosition As Integer = 0
                        Dim TransRow As DataRow = dtResult.NewRow
                        For Each RowObj In rRow.ItemArray
                            If deletemap.Contains(ColumnPosition) Then
                                If RowObj.ToString <> "" Then
                                    TransRow(MeasureIndex) = RowObj
                                End If
                            Else
                                TransRow(dtResult.Columns(dtTable.Columns(ColumnPosition).ColumnName).Ordinal) = RowObj
                            End If
                            ColumnPosition = ColumnPosition + 1
                        Next
                        dtResult.Rows.Add(TransRow)
                    Next
                    ' The extra column is removed again when no row received a value, so a
                    ' transposed result without partly empty columns keeps its original columns.
                    Dim DeleteEngeneeringColumn As Boolean = True
                    For Each RowObj As DataRow In dtResult.Rows
                        If RowObj(MeasureIndex).ToString <> "" Then
                            DeleteEngeneeringColumn = False
                            Exit For
                        End If
                    Next
                    If DeleteEngeneeringColumn Then
                        dtResult.Columns.RemoveAt(MeasureIndex)
                    End If
                    Return dtResult
                Else
                    Return dtTable
                End If
            End If
        Catch ex As Exception
            ' Logged under this connection and rethrown unchanged, so the caller sees the original
            ' exception.
            VDMLog(LogID, LogContext, "Schema/Create/FillData: " & ex.Message, False, "FillData", "ERROR", 44410, AdminConnections.ReturnConnection(_STR_ConnectionName))
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds a copy of dt with more specific column types. The last MeasureCount columns take
    ''' their type from the view's measure definitions, and every other column is inferred from its
    ''' values. The copy is filled with ImportRow, which converts values to the new types. Any
    ''' exception, including a value that does not convert, makes the method return dt unchanged.
    ''' During the scan, empty level cells in dt itself are cleared.
    ''' </summary>
    Private Function FormatDataType(dt As DataTable, MeasureCount As Integer) As DataTable
        Dim dtResult As New DataTable
        Dim TypeList As New List(Of Type)
        Try
            Dim OBJ_Info As ViewInfo = VDMView.ReturnView()
            For I As Integer = 0 To dt.Columns.Count - 1
                ' Measures are the trailing columns because FillData appends them after all level
                ' columns.
                If I >= dt.Columns.Count - MeasureCount Then
                    Select Case True
                        ' No measure definitions in the view: every measure column stays Decimal.
                        Case OBJ_Info.Measures.Count = 0
                            TypeList.Add(GetType(Decimal))
                        Case Else
                            ' A measure column takes its type from a view measure with the same
                            ' name, and stays Decimal otherwise. Under Option Compare Text this
                            ' name match ignores case.
                            Dim TypeCount As Integer = TypeList.Count
                            For K As Integer = 0 To OBJ_Info.Measures.Count - 1
                                If OBJ_Info.Measures(K).Name = dt.Columns(I).ColumnName Then
                                    ' Datatype codes map as follows: 1 to String, 2 and 6 to Date,
                                    ' 3 to Integer, 26 to Decimal, and any other code to String.
                                    Select Case OBJ_Info.Measures(K).Datatype
                                        Case 1
                                            TypeList.Add(GetType(String))
                                        Case 2
                                            TypeList.Add(GetType(Date))
                                        Case 3
                                            TypeList.Add(GetType(Integer))
                                        Case 26
                                            TypeList.Add(GetType(Decimal))
                                        Case 6
                                            TypeList.Add(GetType(Date))
                                        Case Else
                                            TypeList.Add(GetType(String))
                                    End Select
                                    Exit For
                                End If
                            Next
                            ' No view measure matched this column name, so nothing was appended
                            ' above and the column defaults to Decimal.
                            If TypeList.Count = TypeCount Then
                                TypeList.Add(GetType(Decimal))
                            End If
                    End Select
                Else
                    ' A level column starts as String. The first row's value sets the candidate
                    ' type, and each later non-empty value must classify the same way, or the
                    ' column falls back to String and the scan stops. Values 12, 3.5 and an empty
                    ' cell give Decimal; 12 followed by abc gives String; a column whose first
                    ' cell is empty stays String.
                    Dim CurType As Type = GetType(String)
                    Dim dataChanged As Boolean = False
                    For J As Integer = 0 To dt.Rows.Count - 1
                        ' Without a configured null text, blank cells are the only values treated
                        ' as null.
                        If OBJ_Info.NullValueText = "" Then
                            Dim CheckRow As DataRow = dt.Rows(J)
                            ' A DBNull cell reads as "", which classifies as String.
                            Dim ColumType As Type = GetCandidateTypeByString(ReturnLegalStringVariableAdmin(CheckRow.Item(I).ToString))

                            If J > 0 Then
                                If CheckRow.Item(I).ToString = "" Then
                                    'if empty normalize with nothing
                                    dt.Rows(J).Item(I) = Nothing
                                Else
                                    If Not CurType Is ColumType Then
                                        CurType = GetType(String)
                                        Exit For
                                    End If
                                End If
                            Else
                                CurType = ColumType
                            End If
                        Else
                            'Null Value Config
                            Dim CheckRow As DataRow = dt.Rows(J)
                            Dim ColumType As Type
                            ' With a null text configured, cells equal to it, ignoring case, are
                            ' cleared and take no part in typing. If the first row holds the null
                            ' text, the candidate stays String, so the column ends up String once
                            ' any later value is non-empty.
                            If CheckRow.Item(I) = OBJ_Info.NullValueText Then
                                CheckRow.Item(I) = Nothing
                            Else
                                ColumType = GetCandidateTypeByString(ReturnLegalStringVariableAdmin(CStr(CheckRow.Item(I))))
                                If J > 0 Then
                                    If CheckRow.Item(I).ToString = "" Then
                                        'if empty normalize with nothing
                                        dt.Rows(J).Item(I) = Nothing
                                    Else
                                        ' As in the branch without null text, any mismatch here
                                        ' forces String.
                                        If Not CurType Is ColumType Then
                                            CurType = GetType(String)
                                            Exit For
                                        End If
                                    End If
                                Else
                                    CurType = ColumType
                                End If
                            End If
                        End If

                    Next
                    TypeList.Add(CurType)
                End If
            Next
            ' Columns are recreated in the same order with the same names, so ordinals match those
            ' in dt.
            For I As Integer = 0 To dt.Columns.Count - 1
                Dim IDC = dtResult.Columns.Add(dt.Columns(I).ColumnName, TypeList(I))
            Next
            For I As Integer = 0 To dt.Rows.Count - 1
                ' ImportRow copies each row, with its values and row state, into the retyped table
                ' and converts the values to the new column types.
                dtResult.ImportRow(dt.Rows(I))
            Next
            Return dtResult
        Catch ex As Exception
            Return dt
        End Try
    End Function
    ''' <summary>
    ''' Uses the same test as GetLevelNodes: no d: marker but at least one hyphen. String.Contains
    ''' does not follow Option Compare Text, so D: in upper case does not count as the marker.
    ''' Example: [A].[B]-[C].[D] is transposed, d:[A].[B] is not.
    ''' </summary>
    Private Function IsTransposed(ByVal STR_LegalName As String) As Boolean
        Dim RowS As New List(Of String)
        If STR_LegalName.Contains("d:") = False AndAlso STR_LegalName.Contains("-") Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Extracts upper-cased level names from an axis text. The text is split on hyphens when
    ''' transposed and on d: otherwise; CompareMethod.Text lets d: match the D: left by
    ''' upper-casing. Each piece yields the part after its last .[ with brackets removed, and pieces
    ''' without .[ are skipped. Example: d:[Geo].[Region]d:[Time].[Year] gives REGION and YEAR.
    ''' </summary>
    Private Function GetLevelNodes(ByVal STR_LegalName As String) As List(Of String)
        Dim RowS As New List(Of String)
        Dim Axe As String()
        If STR_LegalName.Contains("d:") = False AndAlso STR_LegalName.Contains("-") Then
            'Transposed Axes
            Axe = Split(STR_LegalName.ToUpper, "-", -1, CompareMethod.Text)
        Else
            Axe = Split(STR_LegalName.ToUpper, "d:", -1, CompareMethod.Text)
        End If
        For I As Integer = 0 To (Axe.Count) - 1
            Dim Parts As String() = Split(Axe(I), ".[", -1, CompareMethod.Text)
            If (Parts.Count) > 1 Then
                Dim RowName = Parts(Parts.Count - 1).Replace("]", "")
                RowS.Add(RowName.Replace("[", ""))
            End If
        Next
        Return RowS
    End Function
    ''' <summary>
    ''' Appends each group's Group value to RowNames and returns that same list; only the given
    ''' level is visited, not nested RowValues, and groups with and without children are treated
    ''' alike.
    ''' </summary>
    Private Function GetLevelNodes(ByVal DT_SchemaTable As DataTable, ByVal Grouprows As List(Of RowGroup), ByVal RowNames As List(Of String)) As List(Of String)
        For I As Integer = 0 To Grouprows.Count - 1
            If Grouprows(I).RowValues.Count > 0 Then
                'Summary Row
                RowNames.Add(Grouprows(I).Group)
            Else
                'Detail Row
                RowNames.Add(Grouprows(I).Group)
            End If
        Next
        Return RowNames
    End Function
    ''' <summary>
    ''' Appends, for each group at this level, the ordinal of the column named by its Name and
    ''' returns the same list. Every Name must exist as a column, because the name lookup returns
    ''' Nothing for a missing column and reading its Ordinal then throws.
    ''' </summary>
    Private Function GetLevelNodex(ByVal DT_SchemaTable As DataTable, ByVal Grouprows As List(Of RowGroup), ByVal RowX As List(Of Integer)) As List(Of Integer)
        For I As Integer = 0 To Grouprows.Count - 1
            If Grouprows(I).RowValues.Count > 0 Then
                'Summary Row
                RowX.Add(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal)
            Else
                'Detail Row
                RowX.Add(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal)
            End If
        Next
        Return RowX
    End Function
    ''' <summary>
    ''' Returns Grouprows.Count whenever the list is non-empty and the ColIndex passed in when it is
    ''' empty; the branch taken inside the loop does not change the result. Three groups give 3; no
    ''' groups with ColIndex 1 give 1.
    ''' </summary>
    Private Function FindDSRowIndex(ByVal DT_SchemaTable As DataTable, ByVal Grouprows As List(Of RowGroup), ByVal ColIndex As Integer) As Integer
        For I As Integer = 0 To Grouprows.Count - 1
            If Grouprows(I).RowValues.Count > 0 Then
                'Summary Row
                ColIndex = Grouprows.Count
            Else
                'Detail Row
                ColIndex = Grouprows.Count
            End If
        Next
        Return ColIndex
    End Function
    ''' <summary>
    ''' Emits the data rows by walking the row and column trees, writing each level's caption into
    ''' its level column and reading IsSummaryResult cells (the measure count) from CellMap per row,
    ''' starting at ActiveCellPosition. It handles three shapes: rows with columns, rows only, and
    ''' columns only. A non-empty cell goes through CDec and an empty one becomes 0; running past
    ''' CellMap's end or an unreadable number throws into FillData's handler.
    ''' </summary>
    Private Function FillPos(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer) As DataTable
        If Grouprows.Count > 0 Then
            If Colgroups.Count > 0 Then
                'Collect Summary COlumns                
                Dim SummaryRows As New List(Of String)
                For J As Integer = 0 To Grouprows.Count - 1
                    If Grouprows(J).RowValues.Count > 0 Then
                        'Summary Row
                        Dim SummaryRowsCaptions As New List(Of String)
                        Dim SummaryRowsIndex As New List(Of Integer)
                        Dim SummaryLastColIndex As Integer = FindDSRowIndex(DT_SchemaTable, Grouprows(J).RowValues, 1)
                        If SummaryRows.Contains(Grouprows(J).Caption) Then
                            SummaryRowsCaptions.Add(Grouprows(J).DisplayName)
                            SummaryRows.Add(Grouprows(J).Caption)
                        Else
                            SummaryRowsCaptions.Add(Grouprows(J).Caption)
                            SummaryRows.Add(Grouprows(J).Caption)
                        End If
                        SummaryRowsIndex.Add(DT_SchemaTable.Columns(Grouprows(J).Name).Ordinal)
                        ' A top-level row with children is expanded depth-first by
                        ' FillPosColumnGroup, which crosses every leaf row with every column
                        ' group; this row's caption and ordinal seed the ancestor lists written on
                        ' each emitted row.
                        FillPosColumnGroup(DT_SchemaTable, Colgroups, Grouprows(J).RowValues, New List(Of String), New List(Of Integer), CellMap, IsSummaryResult, SummaryRowsCaptions, SummaryRowsIndex)
                    Else
                        Dim SummaryRowsCaptions As New List(Of String)
                        Dim SummaryRowCaption As New List(Of String)
                        Dim SummaryRowsIndex As New List(Of Integer)
                        Dim SummaryRowTitle As String = Grouprows(J).Caption
                        If SummaryRows.Contains(Grouprows(J).Caption) Then
                            SummaryRowCaption.Add(Grouprows(J).DisplayName)
                            SummaryRowTitle = Grouprows(J).DisplayName
                            SummaryRows.Add(Grouprows(J).Caption)
                        Else
                            SummaryRowCaption.Add(Grouprows(J).Caption)
                            SummaryRowTitle = Grouprows(J).Caption
                            SummaryRows.Add(Grouprows(J).Caption)
                        End If
                        SummaryRowsIndex.Add(DT_SchemaTable.Columns(Grouprows(J).Name).Ordinal)
                        ' A childless top-level row is crossed with each top-level column group:
                        ' nested column groups go to FillSummaryColumnHeader, and leaf column
                        ' groups yield one row here.
                        For I As Integer = 0 To Colgroups.Count - 1
                            ' SubAxis sets how many rows each leaf column produces; with 1, each
                            ' leaf column gives exactly one row, and the row caption and index
                            ' lists are read only at position 0.
                            Dim SubAxis As Integer = 1
                            If Colgroups(I).ColValues.Count > 0 Then
                                Dim SummaryColCaption As New List(Of String)
                                Dim SummaryColIndex As New List(Of Integer)
                                SummaryColCaption.Add(Colgroups(I).Group)
                                SummaryColIndex.Add(DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal)
                                Dim dtresult = FillSummaryColumnHeader(DT_SchemaTable, Colgroups(I).ColValues, Grouprows, SummaryColCaption, SummaryColIndex, SummaryRowCaption, SummaryRowsIndex, SubAxis, SummaryRowTitle, DT_SchemaTable.Columns(Grouprows(J).Name).Ordinal, CellMap, IsSummaryResult)
                            Else
                                For Z As Integer = 0 To SubAxis - 1
                                    Dim newrow As DataRow = DT_SchemaTable.NewRow
                                    Dim ColNode As String = Colgroups(I).Name
                                    ' A column group without a level name is written to a column
                                    ' called NoMember, which must already exist in the table,
                                    ' since CreateColumns adds no column for an empty name.
                                    If ColNode = "" Then
                                        ColNode = "NoMember"
                                    End If
                                    Dim ColumnID As Integer = DT_SchemaTable.Columns(ColNode).Ordinal
                                    If SummaryRowsCaptions.Contains(Colgroups(I).Caption) Then
                                        newrow.Item(ColumnID) = Colgroups(I).DisplayName
                                        SummaryRowsCaptions.Add(Colgroups(I).Caption)
                                    Else
                                        newrow.Item(ColumnID) = Colgroups(I).Caption
                                        SummaryRowsCaptions.Add(Colgroups(I).Caption)
                                    End If
                                    newrow.Item(SummaryRowsIndex.Item(Z)) = SummaryRowCaption.Item(Z)
                                    ' colIndex counts down from the measure count, so measure V
                                    ' lands in column Count minus (IsSummaryResult minus V): with
                                    ' 2 measures and 7 columns the values go to ordinals 5 and 6,
                                    ' and the cursor advances by 2.
                                    Dim colIndex As Integer = IsSummaryResult
                                    For V As Integer = 0 To IsSummaryResult - 1
                                        Dim value As Decimal = 0
                                        If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                                            value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                                        End If
                                        newrow.Item(DT_SchemaTable.Columns.Count - colIndex) = value
                                        colIndex = colIndex - 1
                                        ActiveCellPosition += 1
                                    Next
                                    DT_SchemaTable.Rows.Add(newrow)
                                Next
                            End If
                        Next
                    End If
                Next
            Else
                'No Summaryrows / Just data
                Dim DetailRowCaption As New List(Of String)
                ' Rows-only shape: nested row groups are expanded by FillDataRow, and a leaf group
                ' yields one row with its caption and its measure values.
                For J As Integer = 0 To Grouprows.Count - 1
                    If Grouprows(J).RowValues.Count > 0 Then
                        Dim SummaryRowCaption As New List(Of String)
                        Dim SummaryRowIndex As New List(Of Integer)
                        If DetailRowCaption.Contains(Grouprows(J).Caption) Then
                            SummaryRowCaption.Add(Grouprows(J).DisplayName)
                            DetailRowCaption.Add(Grouprows(J).Caption)
                        Else
                            SummaryRowCaption.Add(Grouprows(J).Caption)
                            DetailRowCaption.Add(Grouprows(J).Caption)
                        End If
                        SummaryRowIndex.Add(DT_SchemaTable.Columns(Grouprows(J).Name).Ordinal)
                        ' SummaryRowCaption and SummaryRowIndex start with this group's caption
                        ' and column; FillDataRow appends to them as it descends.
                        Dim DtTable = FillDataRow(DT_SchemaTable, Colgroups, Grouprows(J).RowValues, SummaryRowCaption, SummaryRowIndex, CellMap, IsSummaryResult)
                    Else
                        Dim newrow As DataRow = DT_SchemaTable.NewRow
                        Dim ColumnID As Integer = DT_SchemaTable.Columns(Grouprows(J).Name).Ordinal
                        If DetailRowCaption.Contains(Grouprows(J).Caption) Then
                            newrow.Item(ColumnID) = Grouprows(J).DisplayName
                            DetailRowCaption.Add(Grouprows(J).Caption)
                        Else
                            newrow.Item(ColumnID) = Grouprows(J).Caption
                            DetailRowCaption.Add(Grouprows(J).Caption)
                        End If
                        Dim colIndex As Integer = IsSummaryResult
                        For I As Integer = 0 To IsSummaryResult - 1
                            Dim value As Decimal = 0
                            If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                                value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                            End If
                            newrow.Item(DT_SchemaTable.Columns.Count - colIndex) = value
                            colIndex = colIndex - 1
                            ActiveCellPosition += 1
                        Next
                        DT_SchemaTable.Rows.Add(newrow)
                    End If
                Next
            End If
        Else
            'If Summary true and Details=false 
            Dim DetailRowCaption As New List(Of String)
            ' Columns-only shape: column groups act as rows, each leaf column group producing one
            ' row and nested ones being expanded by FillDataColumGroup.
            For J As Integer = 0 To Colgroups.Count - 1
                If Colgroups(J).ColValues.Count > 0 Then
                    Dim SummaryRowCaption As New List(Of String)
                    Dim SummaryRowIndex As New List(Of Integer)
                    If DetailRowCaption.Contains(Colgroups(J).Caption) Then
                        SummaryRowCaption.Add(Colgroups(J).DisplayName)
                        DetailRowCaption.Add(Colgroups(J).Caption)
                    Else
                        SummaryRowCaption.Add(Colgroups(J).Caption)
                        DetailRowCaption.Add(Colgroups(J).Caption)
                    End If
                    SummaryRowIndex.Add(DT_SchemaTable.Columns(Colgroups(J).Name).Ordinal)
                    Dim DtTable = FillDataColumGroup(DT_SchemaTable, Colgroups(J).ColValues, Grouprows, SummaryRowCaption, SummaryRowIndex, CellMap, IsSummaryResult)
                Else
                    Dim newrow As DataRow = DT_SchemaTable.NewRow
                    Dim ColumnID As Integer = DT_SchemaTable.Columns(Colgroups(J).Name).Ordinal
                    If DetailRowCaption.Contains(Colgroups(J).Caption) Then
                        newrow.Item(ColumnID) = Colgroups(J).DisplayName
                        DetailRowCaption.Add(Colgroups(J).Caption)
                    Else
                        newrow.Item(ColumnID) = Colgroups(J).Caption
                        DetailRowCaption.Add(Colgroups(J).Caption)
                    End If
                    ' H plays the same countdown role as colIndex in the other shapes.
                    Dim H As Integer = IsSummaryResult
                    For K As Integer = 0 To IsSummaryResult - 1
                        Dim value As Decimal = 0
                        If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                            value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                        End If
                        newrow.Item(DT_SchemaTable.Columns.Count - H) = value
                        H = H - 1
                        ActiveCellPosition += 1
                    Next
                    DT_SchemaTable.Rows.Add(newrow)
                End If
            Next
        End If
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Recursively emits one row per leaf column group, writing its ancestors' captions, its own
    ''' caption and then the measure cells. ColNew and ColIndex are shared by reference through the
    ''' recursion and only grow, so when two entries target the same column, the later one is
    ''' written last and its caption wins.
    ''' </summary>
    Private Function FillDataColumGroup(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal ColNew As List(Of String), ByVal ColIndex As List(Of Integer), ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer) As DataTable
        Dim SummaryColumns As New List(Of String)
        For I As Integer = 0 To Colgroups.Count - 1
            If Colgroups(I).ColValues.Count > 0 Then
                ' A caption that repeats among siblings at this level enters the ancestor list as
                ' DisplayName; leaf rows below always write their Caption.
                If SummaryColumns.Contains(Colgroups(I).Caption) Then
                    ColNew.Add(Colgroups(I).DisplayName)
                    SummaryColumns.Add(Colgroups(I).Caption)
                Else
                    ColNew.Add(Colgroups(I).Caption)
                    SummaryColumns.Add(Colgroups(I).Caption)
                End If
                ColIndex.Add(DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal)
                Dim SubTable = FillDataColumGroup(DT_SchemaTable, Colgroups(I).ColValues, Grouprows, ColNew, ColIndex, CellMap, IsSummaryResult)
            Else
                Dim newrow As DataRow = DT_SchemaTable.NewRow
                Dim ColumnID As Integer = DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal
                Dim L As Integer
                For J As Integer = 0 To ColIndex.Count - 1
                    newrow.Item(ColIndex(J)) = ColNew(J)
                Next
                newrow.Item(ColumnID) = Colgroups(I).Caption
                L = IsSummaryResult
                For M As Integer = 0 To IsSummaryResult - 1
                    Dim value As Decimal = 0
                    If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                        value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                    End If
                    newrow.Item(DT_SchemaTable.Columns.Count - L) = value
                    L = L - 1
                    ActiveCellPosition += 1
                Next
                DT_SchemaTable.Rows.Add(newrow)
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Row counterpart of FillDataColumGroup: it descends the row tree, adding each branch's
    ''' caption and column to TotalsColCaption and TotalsColIndex, and emits one row per leaf with
    ''' those ancestor captions, its own caption and the measure cells. The lists are shared and
    ''' only grow, so for a repeated column ordinal the latest caption wins.
    ''' </summary>
    Private Function FillDataRow(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal TotalsColCaption As List(Of String), ByVal TotalsColIndex As List(Of Integer), ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer) As DataTable
        Dim SummaryColumns As New List(Of String)
        For I As Integer = 0 To Grouprows.Count - 1
            If Grouprows(I).RowValues.Count > 0 Then
                ' The repeat check here looks at the accumulated ancestor list itself, so a
                ' caption equal to any earlier entry, at any depth, switches to DisplayName.
                If TotalsColCaption.Contains(Grouprows(I).Caption) Then
                    TotalsColCaption.Add(Grouprows(I).DisplayName)
                Else
                    TotalsColCaption.Add(Grouprows(I).Caption)
                End If
                TotalsColIndex.Add(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal)
                Dim SubTable = FillDataRow(DT_SchemaTable, Colgroups, Grouprows(I).RowValues, TotalsColCaption, TotalsColIndex, CellMap, IsSummaryResult)
            Else
                Dim newrow As DataRow = DT_SchemaTable.NewRow
                Dim ColumnID As Integer = DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal
                Dim L As Integer
                For J As Integer = 0 To TotalsColIndex.Count - 1
                    newrow.Item(TotalsColIndex(J)) = TotalsColCaption(J)
                Next
                If SummaryColumns.Contains(Grouprows(I).Caption) Then
                    newrow.Item(ColumnID) = Grouprows(I).DisplayName
                    SummaryColumns.Add(Grouprows(I).Caption)
                Else
                    newrow.Item(ColumnID) = Grouprows(I).Caption
                    SummaryColumns.Add(Grouprows(I).Caption)
                End If
                L = IsSummaryResult
                For M As Integer = 0 To IsSummaryResult - 1
                    Dim value As Decimal = 0
                    If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                        value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                    End If
                    newrow.Item(DT_SchemaTable.Columns.Count - L) = value
                    L = L - 1
                    ActiveCellPosition += 1
                Next
                DT_SchemaTable.Rows.Add(newrow)
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Matches IDs the same way as GetNodeLevelByID and returns the member's level name, or an
    ''' empty string when none matches; CreateColumns and CreateRows add no column for an empty
    ''' name.
    ''' </summary>
    Private Function GetNodeLevel(ByVal MemberInfo As SeeQueryResults.MemberInfo(), ByVal NodeID As String) As String
        For I As Integer = 0 To MemberInfo.Count - 1
            If MemberInfo(I)._ID.ToUpper.Replace("H:", "") = NodeID.ToUpper.Replace("D:", "") Then
                Return MemberInfo(I).levelName
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Finds a column group by ID at a given depth: Level 0 searches this list, and higher levels
    ''' recurse into each group's ColValues. Lists are scanned from the end, so the most recently
    ''' added match wins. MaxIndex is only tested at depth 0, where a negative value returns Nothing
    ''' at once. IDs are compared after upper-casing both sides.
    ''' </summary>
    Private Function RecColgroup(ByVal ColGroups As List(Of ColGroup), ByVal GroupID As String, ByVal Level As Integer, Optional ByVal MaxIndex As Integer = 0) As ColGroup
        If Level > 0 Then
            For I As Integer = ColGroups.Count - 1 To 0 Step -1
                Dim SubGroup As ColGroup = RecColgroup(ColGroups(I).ColValues, GroupID, Level - 1, MaxIndex)
                If SubGroup IsNot Nothing Then
                    Return SubGroup
                End If
            Next
        Else
            If MaxIndex < 0 Then
                Return Nothing
            End If
            For I As Integer = ColGroups.Count - 1 To 0 Step -1
                If ColGroups(I)._ID.ToUpper.Replace("h:", "") = GroupID.ToUpper.Replace("d:", "") Then
                    Return ColGroups(I)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' True only when a group in this list, not in its children, has the same upper-cased ID and
    ''' the same Index; FillData passes the current tuple number as Index.
    ''' </summary>
    Private Function DoesRowGroupExists(ByVal RowGroups As List(Of RowGroup), ByVal GroupID As String, ByVal Index As Integer) As Boolean
        For I As Integer = 0 To RowGroups.Count - 1
            If RowGroups(I)._ID.ToUpper.Replace("h:", "") = GroupID.ToUpper.Replace("d:", "") AndAlso RowGroups(I).Index = Index Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Looks only at the given list and matches on ID alone, ignoring case under Option Compare
    ''' Text.
    ''' </summary>
    Private Function DoesColGroupExists(ByVal ColGroups As List(Of ColGroup), ByVal GroupID As String, ByVal Index As Integer) As Boolean
        For I As Integer = 0 To ColGroups.Count - 1
            If ColGroups(I)._ID = GroupID Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Row counterpart of RecColgroup: it recurses Level times into RowValues, then scans that list
    ''' from its end and returns the last group whose upper-cased ID equals the upper-cased GroupID.
    ''' The reverse scan is what ties children to the group created for the current tuple.
    ''' </summary>
    Private Function GetRowGroup(ByVal RowGroups As List(Of RowGroup), ByVal GroupID As String, ByVal Level As Integer, Optional ByVal MaxIndex As Integer = 0) As RowGroup
        If Level > 0 Then
            For I As Integer = RowGroups.Count - 1 To 0 Step -1
                Dim SubGroup As RowGroup = GetRowGroup(RowGroups(I).RowValues, GroupID, Level - 1, MaxIndex)
                If SubGroup IsNot Nothing Then
                    Return SubGroup
                End If
            Next
        Else
            If MaxIndex < 0 Then
                Return Nothing
            End If
            For I As Integer = RowGroups.Count - 1 To 0 Step -1
                If RowGroups(I)._ID.ToUpper.Replace("h:", "") = GroupID.ToUpper.Replace("d:", "") Then
                    Return RowGroups(I)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Searches only the given list, from its end, comparing IDs with =, so case is ignored and
    ''' nothing else is normalised.
    ''' </summary>
    Private Function FindRowGroup(ByVal RowGroups As List(Of RowGroup), ByVal GroupID As String) As RowGroup
        For I As Integer = RowGroups.Count - 1 To 0 Step -1
            If RowGroups(I)._ID = GroupID Then
                Return RowGroups(I)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Matches Caption at depth 0; for deeper levels the lookup is handed to GetRowGroup one level
    ''' further down.
    ''' </summary>
    Private Function GetRowGroupByName(ByVal RowGroups As List(Of RowGroup), ByVal Caption As String, ByVal Level As Integer, Optional ByVal MaxIndex As Integer = 0) As RowGroup
        If Level > 0 Then
            For I As Integer = RowGroups.Count - 1 To 0 Step -1
                Dim SubGroup As RowGroup = GetRowGroup(RowGroups(I).RowValues, Caption, Level - 1, 0)
                If SubGroup IsNot Nothing Then
                    Return SubGroup
                End If
            Next
        Else
            For I As Integer = RowGroups.Count - 1 To 0 Step -1
                If RowGroups(I).Caption = Caption Then
                    Return RowGroups(I)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Adds one String column for each distinct non-empty level name in the column tree,
    ''' depth-first. The name lookup returns Nothing for an absent column, which is what the
    ''' existence check relies on. The same table object is returned.
    ''' </summary>
    Private Function CreateColumns(ByVal DT_SchemaTable As DataTable, ByVal ColGroups As List(Of ColGroup)) As DataTable
        For I As Integer = 0 To ColGroups.Count - 1
            Dim Column As DataColumn = DT_SchemaTable.Columns(ColGroups(I).Name)
            If Column Is Nothing Then
                If ColGroups(I).Name <> "" Then
                    DT_SchemaTable.Columns.Add(ColGroups(I).Name, GetType(String))
                End If
            End If
            If ColGroups(I).ColValues.Count > 0 Then
                DT_SchemaTable = CreateColumns(DT_SchemaTable, ColGroups(I).ColValues)
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Same walk over the row tree. Because it runs after CreateColumns, a row level with the same
    ''' name as a column level reuses that column.
    ''' </summary>
    Private Function CreateRows(ByVal DT_SchemaTable As DataTable, ByVal RowGroups As List(Of RowGroup)) As DataTable
        For I As Integer = 0 To RowGroups.Count - 1
            Dim Column As DataColumn = DT_SchemaTable.Columns(RowGroups(I).Name)
            If Column Is Nothing Then
                If RowGroups(I).Name <> "" Then
                    Dim NewColumn As DataColumn = DT_SchemaTable.Columns.Add(RowGroups(I).Name, GetType(String))
                End If
            End If
            If RowGroups(I).RowValues.Count > 0 Then
                DT_SchemaTable = CreateRows(DT_SchemaTable, RowGroups(I).RowValues)
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Maps a label from ReturnLegalStringVariableAdmin to a Type, with the labels matching
    ''' regardless of case; anything other than Date or Decimal, including String, maps to String.
    ''' </summary>
    Private Function GetCandidateTypeByString(ByVal CandidateType As String) As Type
        Try
            Select Case CandidateType
                Case "Date"
                    Return GetType(Date)
                Case "Decimal"
                    Return GetType(Decimal)
                Case Else
                    Return GetType(String)
            End Select
        Catch ex As Exception
        End Try
        Return GetType(String)
    End Function
    ''' <summary>
    ''' Classifies a cell text as Date, Decimal or String using the current culture's parsing, with
    ''' dates tested first. The date test only runs for texts longer than five characters that
    ''' contain no .[, so short numbers such as 12 and member paths are never read as dates. A
    ''' Nothing value throws inside the Try and yields String.
    ''' </summary>
    Private Function ReturnLegalStringVariableAdmin(ByVal Value As String) As String
        Try
            Dim DecimalValue As Decimal
            If Value.Length > 5 AndAlso Not Value.Contains(".[") Then
                Dim DateValue As Date
                If Date.TryParse(Value, DateValue) Then
                    Return "Date"
                End If
            End If
            If Decimal.TryParse(Value, DecimalValue) Then
                Return "Decimal"
            End If
        Catch ex As Exception
        End Try
        Return "String"
    End Function
    ''' <summary>
    ''' Two-argument variant: any text that Date.TryParse accepts counts as Date, without the length
    ''' and .[ guard of the one-argument version, and Decimal is tried only afterwards.
    ''' </summary>
    Private Function ReturnLegalStringVariableAdmin(ByVal Value As String, ByVal ColGroups As List(Of ColGroup)) As String
        Try
            Dim DateValue As Date
            If Date.TryParse(Value, DateValue) Then
                Return "Date"
            End If
            Dim DecimalValue As Decimal
            If Decimal.TryParse(Value, DecimalValue) Then
                Return "Decimal"
            End If
        Catch ex As Exception
        End Try
        Return "String"
    End Function
    ''' <summary>
    ''' Crosses one childless top-level row with a nested column group. Branch levels add their
    ''' Group value, not their Caption, and their column to the shared lists, where the latest entry
    ''' for a column wins. Each leaf column yields SubAxis rows carrying the column path, the row
    ''' caption at SummaryRowIndex, SummaryTitle at RealIndex, its own caption and the measure
    ''' cells.
    ''' </summary>
    Private Function FillSummaryColumnHeader(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal SummaryColCaption As List(Of String), ByVal SummaryColIndex As List(Of Integer), ByVal SummaryRowCaption As List(Of String), ByVal SummaryRowIndex As List(Of Integer), ByVal SubAxis As Integer, ByVal SummaryTitle As String, ByVal RealIndex As Integer, ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer) As DataTable
        Dim SummaryColumns As New List(Of String)
        For I As Integer = 0 To Colgroups.Count - 1
            If Colgroups(I).ColValues.Count > 0 Then
                SummaryColCaption.Add(Colgroups(I).Group)
                SummaryColIndex.Add(DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal)
                Dim SubColGroup = FillSummaryColumnHeader(DT_SchemaTable, Colgroups(I).ColValues, Grouprows, SummaryColCaption, SummaryColIndex, SummaryRowCaption, SummaryRowIndex, SubAxis, SummaryTitle, RealIndex, CellMap, IsSummaryResult)
            Else
                For RowDuplicate As Integer = 0 To SubAxis - 1
                    Dim newrow As DataRow = DT_SchemaTable.NewRow
                    Dim ColumnID As Integer = DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal
                    Dim ColIndex As Integer

                    For CNG As Integer = 0 To SummaryColIndex.Count - 1
                        newrow.Item(SummaryColIndex(CNG)) = SummaryColCaption(CNG)
                    Next
                    ' RowDuplicate indexes both lists, so each must hold at least SubAxis entries;
                    ' FillPos passes one entry with SubAxis 1.
                    newrow.Item(SummaryRowIndex.Item(RowDuplicate)) = SummaryRowCaption.Item(RowDuplicate)
                    newrow.Item(RealIndex) = SummaryTitle

                    If SummaryColumns.Contains(Colgroups(I).Caption) Then
                        newrow.Item(ColumnID) = Colgroups(I).DisplayName
                        SummaryColumns.Add(Colgroups(I).Caption)
                    Else
                        newrow.Item(ColumnID) = Colgroups(I).Caption
                        SummaryColumns.Add(Colgroups(I).Caption)
                    End If
                    ColIndex = IsSummaryResult
                    For V As Integer = 0 To IsSummaryResult - 1
                        Dim value As Decimal = 0
                        If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                            value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                        End If
                        newrow.Item(DT_SchemaTable.Columns.Count - ColIndex) = value
                        ColIndex = ColIndex - 1
                        ActiveCellPosition += 1
                    Next
                    DT_SchemaTable.Rows.Add(newrow)
                Next
            End If
        Next

        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Crosses a leaf row that has ancestors with a nested column group. Branch column groups
    ''' extend RowsCaption and RowsIndex, the column path, and each leaf column yields one row with
    ''' the row path from SummaryRowsCaptions, the column path, its own caption and the measure
    ''' cells. The row path is written first, so a column-path entry wins when both target the same
    ''' ordinal.
    ''' </summary>
    Private Function FillColumnSummary(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal RowsCaption As List(Of String), ByVal RowsIndex As List(Of Integer), ByVal SummaryRowsCaptions As List(Of String), ByVal SummaryRowsIndex As List(Of Integer), ByVal RowSize As Integer, ByVal RowCaption As String, ByVal RowCellMapIndex As Integer, ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer) As DataTable
        Dim SummaryColumns As New List(Of String)
        For I As Integer = 0 To Colgroups.Count - 1
            If Colgroups(I).ColValues.Count > 0 Then
                If SummaryColumns.Contains(Colgroups(I).Caption) Then
                    RowsCaption.Add(Colgroups(I).DisplayName)
                    SummaryColumns.Add(Colgroups(I).Caption)
                Else
                    RowsCaption.Add(Colgroups(I).Caption)
                    SummaryColumns.Add(Colgroups(I).Caption)
                End If
                RowsIndex.Add(DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal)
                Dim SubTable = FillColumnSummary(DT_SchemaTable, Colgroups(I).ColValues, Grouprows, RowsCaption, RowsIndex, SummaryRowsCaptions, SummaryRowsIndex, RowSize, RowCaption, RowCellMapIndex, CellMap, IsSummaryResult)
            Else
                Dim newrow As DataRow = DT_SchemaTable.NewRow
                Dim ColumnID As Integer = DT_SchemaTable.Columns(Colgroups(I).Name).Ordinal
                Dim ColIndex As Integer
                For J As Integer = 0 To ((SummaryRowsIndex.Count) - 1)
                    newrow.Item(SummaryRowsIndex(J)) = SummaryRowsCaptions(J)
                Next
                For K As Integer = 0 To ((RowsIndex.Count) - 1)
                    newrow.Item(RowsIndex(K)) = RowsCaption(K)
                Next
                If SummaryColumns.Contains(Colgroups(I).Caption) Then
                    newrow.Item(ColumnID) = Colgroups(I).DisplayName
                    SummaryColumns.Add(Colgroups(I).Caption)
                Else
                    newrow.Item(ColumnID) = Colgroups(I).Caption
                    SummaryColumns.Add(Colgroups(I).Caption)
                End If

                ColIndex = IsSummaryResult
                For V As Integer = 0 To IsSummaryResult - 1
                    Dim value As Decimal = 0
                    If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                        value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                    End If
                    newrow.Item(DT_SchemaTable.Columns.Count - ColIndex) = value
                    ColIndex = ColIndex - 1
                    ActiveCellPosition += 1
                Next
                DT_SchemaTable.Rows.Add(newrow)
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Walks the row tree below one top-level row. For every group it copies the ancestor captions
    ''' and ordinals into fresh lists, so siblings never see each other's entries, unlike in
    ''' FillDataRow. A branch appends itself and recurses; a leaf appends itself and is crossed with
    ''' every column group, nested ones through FillColumnSummary and leaf ones as one row here.
    ''' </summary>
    Private Function FillPosColumnGroup(ByVal DT_SchemaTable As DataTable, ByVal Colgroups As List(Of ColGroup), ByVal Grouprows As List(Of RowGroup), ByVal SummaryRowCaption As List(Of String), ByVal SummaryRowIndex As List(Of Integer), ByVal CellMap As SeeQueryResults.CellData(), ByVal IsSummaryResult As Integer, ByVal PreSummaryRowCaption As List(Of String), ByVal PreSummaryRowIndex As List(Of Integer)) As DataTable
        Dim SummaryColumns As New List(Of String)
        For I As Integer = 0 To Grouprows.Count - 1
            Dim SRowNames As New List(Of String)
            Dim SRowIndex As New List(Of Integer)
            For J As Integer = 0 To PreSummaryRowCaption.Count - 1
                SRowNames.Add(PreSummaryRowCaption(J))
            Next
            For K As Integer = 0 To PreSummaryRowIndex.Count - 1
                SRowIndex.Add(PreSummaryRowIndex(K))
            Next

            If Grouprows(I).RowValues.Count > 0 Then
                If SummaryColumns.Contains(Grouprows(I).Caption) Then
                    SRowNames.Add(Grouprows(I).DisplayName)
                    SummaryColumns.Add(Grouprows(I).Caption)
                Else
                    SRowNames.Add(Grouprows(I).Caption)
                    SummaryColumns.Add(Grouprows(I).Caption)
                End If
                SRowIndex.Add(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal)
                FillPosColumnGroup(DT_SchemaTable, Colgroups, Grouprows(I).RowValues, SummaryRowCaption, SummaryRowIndex, CellMap, IsSummaryResult, SRowNames, SRowIndex)
            Else
                Dim ColumnCaptions As New List(Of String)
                Dim SRowName As String = Grouprows(I).Group
                If SummaryColumns.Contains(Grouprows(I).Caption) Then
                    SRowNames.Add(Grouprows(I).DisplayName)
                    SummaryColumns.Add(Grouprows(I).Caption)
                    SRowName = Grouprows(I).DisplayName
                Else
                    SRowNames.Add(Grouprows(I).Caption)
                    SummaryColumns.Add(Grouprows(I).Caption)
                    SRowName = Grouprows(I).Caption
                End If
                SRowIndex.Add(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal)
                'start data row
                For J As Integer = 0 To Colgroups.Count - 1
                    If Colgroups(J).ColValues.Count > 0 Then
                        ' Each nested column group gets fresh column-path lists seeded with its
                        ' caption, or its DisplayName when the caption repeats among these
                        ' columns, and with its level column.
                        SummaryRowCaption = New List(Of String)
                        SummaryRowIndex = New List(Of Integer)
                        If ColumnCaptions.Contains(Colgroups(J).Caption) Then
                            SummaryRowCaption.Add(Colgroups(J).DisplayName)
                            ColumnCaptions.Add(Colgroups(J).Caption)
                        Else
                            SummaryRowCaption.Add(Colgroups(J).Caption)
                            ColumnCaptions.Add(Colgroups(J).Caption)
                        End If
                        SummaryRowIndex.Add(DT_SchemaTable.Columns(Colgroups(J).Name).Ordinal)
                        FillColumnSummary(DT_SchemaTable, Colgroups(J).ColValues, Grouprows, SummaryRowCaption, SummaryRowIndex, SRowNames, SRowIndex, PreSummaryRowCaption.Count, SRowName, DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal, CellMap, IsSummaryResult)
                    Else
                        Dim newrow As DataRow = DT_SchemaTable.NewRow
                        Dim ColumnID As Integer = DT_SchemaTable.Columns(Colgroups(J).Name).Ordinal
                        Dim SRIndex As Integer
                        For SR As Integer = 0 To PreSummaryRowIndex.Count - 1
                            newrow.Item(PreSummaryRowIndex(SR)) = PreSummaryRowCaption(SR)
                        Next
                        ' The leaf's own caption goes straight into its level column; ancestor
                        ' captions come from PreSummaryRowCaption, so the leaf is written once.
                        newrow.Item(DT_SchemaTable.Columns(Grouprows(I).Name).Ordinal) = SRowName
                        If ColumnCaptions.Contains(Colgroups(J).Caption) Then
                            newrow.Item(ColumnID) = Colgroups(J).DisplayName
                            ColumnCaptions.Add(Colgroups(J).Caption)
                        Else
                            newrow.Item(ColumnID) = Colgroups(J).Caption
                            ColumnCaptions.Add(Colgroups(J).Caption)
                        End If

                        SRIndex = IsSummaryResult
                        For K As Integer = 0 To IsSummaryResult - 1
                            Dim value As Decimal = 0
                            If CellMap(ActiveCellPosition).ValueLogical <> "" Then
                                value = CDec(CellMap(ActiveCellPosition).ValueLogical)
                            End If
                            newrow.Item(DT_SchemaTable.Columns.Count - SRIndex) = value
                            SRIndex = SRIndex - 1
                            ActiveCellPosition += 1
                        Next
                        DT_SchemaTable.Rows.Add(newrow)
                    End If
                Next
            End If
        Next
        Return DT_SchemaTable
    End Function
    ''' <summary>
    ''' Replaces brackets, punctuation and spaces with numeric character references, working top to
    ''' bottom. Order matters: .[ is encoded as a pair before [ alone, and %20 before the space, so
    ''' [A].[B] becomes &amp;#91;A&amp;#93;&amp;#46;&amp;#91;B&amp;#93; and A%20B becomes
    ''' A&amp;#32B. None of the inserted references contains a character replaced later, so nothing
    ''' is encoded twice.
    ''' </summary>
    Private Function StripSeperator(ByVal Legal As String) As String
        Legal = Legal.Replace(".[", "&#46;&#91;")
        Legal = Legal.Replace("%20", "&#32")
        Legal = Legal.Replace(">", "&gt;")
        Legal = Legal.Replace("(", "&#40")
        Legal = Legal.Replace(")", "&#41")
        Legal = Legal.Replace("<", "&lt;")
        Legal = Legal.Replace(":", "&#58")
        Legal = Legal.Replace("-", "&#45")
        Legal = Legal.Replace("'", "&#39")
        Legal = Legal.Replace(".[", "&#46;&#91;")
        Legal = Legal.Replace("=", "&#61")
        Legal = Legal.Replace(",", "&#44")
        Legal = Legal.Replace("?", "&#63")
        Legal = Legal.Replace(" ", "&#32")
        Legal = Legal.Replace("{", "&#123")
        Legal = Legal.Replace("}", "&#125")
        Legal = Legal.Replace("]", "&#93;")
        Legal = Legal.Replace("[", "&#91;")
        Legal = Legal.Replace("/", "&#47")
        Legal = Legal.Replace("\", "&#92")
        Legal = Legal.Replace("|", "&#124")
        Return Legal
    End Function
    ''' <summary>
    ''' Resolves a result column name to a .NET type through the current view's report fields. The
    ''' first pass compares names exactly, ignoring case. A matching field whose VDMField cannot be
    ''' found does not end the search, and when no field matches at all the result is String.
    ''' </summary>
    Private Function ReturnMemberInfo(ByVal Field As String) As Type

        Dim OBJ_View As ViewInfo = VDMView.View
        For I As Integer = 0 To OBJ_View.ReportFields.Count - 1

            If OBJ_View.ReportFields(I).Field.ToUpper = Field.ToUpper Then

                Dim VDMField As VDMField = ReturnVDMField(ReturnVDMTable(OBJ_View.ReportFields(I).DBTable, OBJ_View), OBJ_View.ReportFields(I).Field)

                If VDMField IsNot Nothing Then
                    ' Type codes in this pass: 1 and 5 to String, 2 and 6 to Date, 3 to Integer, 7
                    ' to Boolean, 26 to Decimal, and others to String.
                    Select Case VDMField.DataTypeIndex
                        Case Is = 1
                            Return GetType(String)
                        Case 2
                            Return GetType(Date)
                        Case 3

                            Return GetType(Integer)
                        Case 5

                            Return GetType(String)

                        Case 6
                            Return GetType(Date)
                        Case 7
                            Return GetType(Boolean)
                        Case 26
                            Return GetType(Decimal)
                        Case Else
                            Return GetType(String)
                    End Select
                End If
            End If
        Next
        ' Fallback pass: # and %20 are removed from each configured field before comparing, so a
        ' configured Net%20Sales matches the requested name NetSales.
        For I As Integer = 0 To OBJ_View.ReportFields.Count - 1

            Dim cleandField As String = OBJ_View.ReportFields(I).Field
            cleandField = cleandField.Replace("#", "")
            cleandField = cleandField.Replace("%20", "")
            If cleandField.ToUpper = Field.ToUpper Then

                Dim VDMField As VDMField = ReturnVDMField(ReturnVDMTable(OBJ_View.ReportFields(I).DBTable, OBJ_View), OBJ_View.ReportFields(I).Field)

                If VDMField IsNot Nothing Then
                    ' Same mapping as the first pass, except that code 3 gives Decimal here.
                    Select Case VDMField.DataTypeIndex
                        Case Is = 1
                            Return GetType(String)
                        Case 2
                            Return GetType(Date)
                        Case 3

                            Return GetType(Decimal)
                        Case 5

                            Return GetType(String)

                        Case 6
                            Return GetType(Date)
                        Case 7
                            Return GetType(Boolean)
                        Case 26
                            Return GetType(Decimal)
                        Case Else
                            Return GetType(String)
                    End Select
                End If
            End If
        Next
        Return GetType(String)
    End Function
    ''' <summary>
    ''' Normalises a cell text for an information level, matched ignoring case. NUMERIC drops both .
    ''' and , so 1.234,50 and 1,234.50 both become 123450, while INTEGER drops only dots. An empty
    ''' text, before or after stripping, yields DBNull for Text_null, NUMERIC and INTEGER. Boolean
    ''' is True only for TRUE in any case; every other level, DateTime included, passes the text
    ''' through unchanged.
    ''' </summary>
    Private Function ReturnCellValue(ByVal Value As String, ByVal InfoLevel As String) As Object
        Select Case InfoLevel
            Case "DateTime"
                Return Value
            Case "Text_null"
                If Value = "" Then
                    Return DBNull.Value
                Else
                    Return Value
                End If
            Case "NUMERIC"
                Value = Value.Replace(".", "")
                Value = Value.Replace(",", "")
                If Value = "" Then
                    Return DBNull.Value
                Else
                    Return Value
                End If
            Case "INTEGER"
                Value = Value.Replace(".", "")
                If Value = "" Then
                    Return DBNull.Value
                Else
                    Return Value
                End If
            Case "Boolean"
                If Value.ToUpper = "TRUE" Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return Value
        End Select
    End Function
    ''' <summary>
    ''' Sends Stmt as a drill-down request to the connection's query endpoint and returns the reply
    ''' as a table of untyped columns. Every SELECT TOP n in the statement is removed, SELECT
    ''' included, and the count from the first match is sent as the top value; the pattern is
    ''' case-sensitive. On any failure the error is logged under the selected connection and an
    ''' empty table is returned, as on an empty reply.
    ''' </summary>
    Public Function DrillDown(Stmt As String) As DataTable
        Dim MeasureHeader As String = ""
        Try
            Dim expr As String = "SELECT TOP\s*(\d+)"
            Dim addString As String = ""
            If (Regex.IsMatch(Stmt, expr)) Then
                Dim m As Match = Regex.Match(Stmt, expr)
                addString = String.Format("TOP {0}", m.Groups(1).Value.Trim())
                Stmt = Regex.Replace(Stmt, expr, "")
            Else

            End If
            ' The request body is assembled as text: the statement goes into the expressions array
            ' next to a fixed second entry, and top receives the TOP n text built above.
            Dim Into As String = "{""drilldown"":{"""", ""expressions"":[""" & Stmt & """, '""유형""'],""top"":" & addString & ",""bottom"":null},""layout"":{""measure"" :{},""row"":{}}}"
            VDMLog(LogID, LogContext, String.Format("Query:{0}", Into), False, "DrillDown", "INFO", 11457, AdminConnections.ReturnConnection(_STR_ConnectionName))
            ' The JSON text is encoded as UTF-8 bytes for Exec, addressed to the server plus
            ' /$query. The reply is read back as text and parsed with Json.NET into untyped
            ' objects, so member access on response and its children is resolved at run time.
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(Into)
            Dim COMM As Object = DConnection.Connection.Exec(DConnection.Server & "/$query", bytes)
            Dim Result As Object = DConnection.Connection.Reader.ReadAllOutput(COMM)
            Dim response As Object = JsonConvert.DeserializeObject(CStr(Result))
            Dim dsBooking As Object = response("result")
            ' Because of Exit For only the first header is examined; its value is kept only so the
            ' error message can name the measure.
            For Each Header As Object In dsBooking.headers
                If Header.header = "Measures" Then
                    MeasureHeader = Header.Value.ToString
                End If
                Exit For
            Next
            Dim arrBooking_dimension As Object = response("dimensions")
            Dim arrBooking As Object = arrBooking_dimension("data")
            Dim dtBooking As New DataTable
            ' Column names come from the items of the first entry in dimensions.data.headers.
            ' Every entry, the first included, then becomes one row whose cells are filled by
            ' position from each item's v value; an entry with more items than there are columns
            ' throws and ends in the empty-table path.
            For Each ItemArr As Object In arrBooking.headers
                For Each Item As Object In ItemArr.headers
                    dtBooking.Columns.Add(Item.header)
                Next
                Exit For
            Next
            For Each itemarrr As Object In arrBooking.headers
                Dim rowItem As DataRow = dtBooking.NewRow
                Dim intloop As Integer = 0
                For Each Item As Object In itemarrr.headers
                    rowItem.Item(intloop) = Item.v.Value

                    intloop = intloop + 1
                Next
                dtBooking.Rows.Add(rowItem)
            Next
            Return dtBooking
        Catch ex As Exception
            If MeasureHeader <> "" Then
                VDMLog(LogID, "", "Query Error: " & MeasureHeader & " is not a KPI try with RowItems" & ex.Message, False, "", "ERROR", 19742, AdminConnections.ReturnConnection(AdminConnections.SelectedConnection))
            Else
                VDMLog(LogID, "", "Query Error: " & ex.Message, False, "", "ERROR", 19742, AdminConnections.ReturnConnection(AdminConnections.SelectedConnection))
            End If
        End Try
        Return New DataTable
    End Function
    ''' <summary>
    ''' Runs the prepared summary command into Table. For ADO the command is executed into an ADODB
    ''' recordset, which the OleDb adapter copies into the table; for other providers the adapter
    ''' runs the command it was built around. InitializeCommands, InitializeCommandsConnection and
    ''' InitializeCommandString must have run first.
    ''' </summary>
    Public Sub FillSummary(ByVal Table As DataTable)
        If DConnection.Type = "ADO" Then
            _RecordSet = _Cmd_FillSummary.Execute
            _DA_FillSummary.Fill(Table, _RecordSet)
        Else
            _DA_FillSummary.Fill(Table)
        End If
    End Sub
    ''' <summary>
    ''' Same as the DataTable overload but fills a DataSet, leaving the adapter to decide which
    ''' table or tables receive the rows.
    ''' </summary>
    Public Sub FillSummary(ByVal Table As DataSet)
        If DConnection.Type = "ADO" Then
            _RecordSet = _Cmd_FillSummary.Execute
            _DA_FillSummary.Fill(Table, _RecordSet)
        Else
            _DA_FillSummary.Fill(Table)
        End If
    End Sub
    ''' <summary>
    ''' Sets the summary command text to Query, logs it and fills the shared
    ''' AdminConnections.Results() set. The log shows a placeholder instead of the query when query
    ''' hiding is on, and a different placeholder when Redacted is set; Redacted is checked last, so
    ''' it wins. The log uses the current view's name and Con, while the command and adapter belong
    ''' to this instance.
    ''' </summary>
    Public Sub FillSummary(ByVal Query As String, ByVal Con As ConnectionSchema, Optional ByVal Redacted As Boolean = False)
        Dim STR_Query As String = "Query:" & Query
        If HideQuery Or HideQueryAdmin Then
            STR_Query = "_*v#d#m*_"
        End If
        If Redacted Then
            STR_Query = "_*v#d#m_red*_"
        End If
        VDMLog(LogID, VDMView.View.ViewName, STR_Query, False, "FillSummary", "INFO", 82, Con)
        If DConnection.Type = "ADO" Then
            _Cmd_FillSummary.CommandText = Query
            _RecordSet = _Cmd_FillSummary.Execute
            _DA_FillSummary.Fill(AdminConnections.Results(), _RecordSet)
        Else
            _Cmd_FillSummary.CommandText = Query
            _DA_FillSummary.Fill(AdminConnections.Results())
        End If

    End Sub
    ''' <summary>
    ''' Exposes the last ADODB recordset produced by a summary fill on an ADO connection; for other
    ''' providers it stays as InitializeCommands left it.
    ''' </summary>
    Property RecordSet As Object
        Get
            Return _RecordSet
        End Get
        Set(value As Object)
            _RecordSet = value
        End Set
    End Property
    ''' <summary>
    ''' The adapter and command properties expose the objects chosen by InitializeCommands;
    ''' replacing one does not rewire the other, because each adapter keeps the command it was
    ''' constructed with.
    ''' </summary>
    Property DAFillSummary As Object
        Get
            Return _DA_FillSummary
        End Get
        Set(value As Object)
            _DA_FillSummary = value
        End Set
    End Property
    ''' <summary>
    ''' For SQLRead, Artemis, FormatString, FormatSharepoint and SQLAzure this returns the summary
    ''' query text once InitializeCommandString has run.
    ''' </summary>
    Property CmdFillSummary As Object
        Get
            Return _Cmd_FillSummary
        End Get
        Set(value As Object)
            _Cmd_FillSummary = value
        End Set
    End Property
    Property DAFill As Object
        Get
            Return _DA_Fill
        End Get
        Set(value As Object)
            _DA_Fill = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the detail command, or the detail query text for the string-based types; no fill
    ''' method in this class executes it.
    ''' </summary>
    Public Property CmdFill As Object
        Get
            Return _Cmd_Fill
        End Get
        Set(value As Object)
            _Cmd_Fill = value
        End Set
    End Property
    Public Property SchemaColumnsFiltered As DataTable
        Get
            Return _DT_SchemaColumnsFiltered
        End Get
        Set(value As DataTable)
            _DT_SchemaColumnsFiltered = value
        End Set
    End Property
    ''' <summary>
    ''' Filtered and unfiltered tables are separate objects, so assigning one never updates the
    ''' other.
    ''' </summary>
    Public Property SchemaTablesFiltered As DataTable
        Get
            Return _DT_SchemaTablesFiltered
        End Get
        Set(value As DataTable)
            _DT_SchemaTablesFiltered = value
        End Set
    End Property
    Public Property SchemaViewsFiltered As DataTable
        Get
            Return _DT_SchemaViewsFiltered
        End Get
        Set(value As DataTable)
            _DT_SchemaViewsFiltered = value
        End Set
    End Property
    Public Property SchemaColumns As DataTable
        Get
            Return _DT_SchemaColumns
        End Get
        Set(value As DataTable)
            _DT_SchemaColumns = value
        End Set
    End Property
    ''' <summary>
    ''' Replacing the connection does not rebuild the commands; InitializeCommands and
    ''' InitializeCommandsConnection have to run again so they follow the new Type and connection
    ''' object.
    ''' </summary>
    Public Property DConnection As DatabaseConnection
        Get
            Return _DConnection
        End Get
        Set(value As DatabaseConnection)
            _DConnection = value
        End Set
    End Property
    ''' <summary>
    ''' The name is the key passed to AdminConnections.ReturnConnection by every log call and by
    ''' FillData, so changing it redirects both the log entries and where the group trees are
    ''' stored.
    ''' </summary>
    Public Property ConnectionName As String
        Get
            Return _STR_ConnectionName
        End Get
        Set(value As String)
            _STR_ConnectionName = value
        End Set
    End Property
    Public Property SchemaTables As DataTable
        Get
            Return _DT_SchemaTables
        End Get
        Set(value As DataTable)
            _DT_SchemaTables = value
        End Set
    End Property
    Public Property SchemaViews As DataTable
        Get
            Return _DT_SchemaViews
        End Get
        Set(value As DataTable)
            _DT_SchemaViews = value
        End Set
    End Property
    ''' <summary>
    ''' Detail result table, only stored here; FillSummary with a query writes to
    ''' AdminConnections.Results() instead.
    ''' </summary>
    Public Property Result As DataTable
        Get
            Return _DS_Result
        End Get
        Set(value As DataTable)
            _DS_Result = value
        End Set
    End Property
    Public Property ResultFiltered As DataTable
        Get
            Return _DS_Result_Filtered
        End Get
        Set(value As DataTable)
            _DS_Result_Filtered = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as an empty table, so readers get zero rows rather than Nothing before the first
    ''' assignment.
    ''' </summary>
    Public Property SummaryResult As DataTable
        Get
            Return SummaryResult_
        End Get
        Set(value As DataTable)
            SummaryResult_ = value
        End Set
    End Property
    Public Property SummaryResultFiltered As DataTable
        Get
            Return SummaryfilteredResult
        End Get
        Set(value As DataTable)
            SummaryfilteredResult = value
        End Set
    End Property
End Class
End Namespace
