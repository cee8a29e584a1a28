' Holds the query state of one connection (query and clause text, schema, description and result
' tables, and HTTP client objects) and sets up the command and data-adapter pairs that fill the
' detail and summary tables. InitializeCommands picks a command and adapter class from the
' connection's type string, InitializeCommandsConnection binds those commands to the connection,
' and InitializeCommandString gives them their query text, so they are meant to run in that order.
' For five types (RevQ SaaS, InterProse ACE, InterSystems DeepSee, InterSystems IRIS BI, QuaneVo)
' no command object is used, and the last step stores the query strings themselves in the command
' fields. Option Compare Text makes every string comparison here case-insensitive, including the
' type Select Case and member caption matching.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports VDM.Core
Imports System.Drawing.Point
Imports U2.Data.Client
Imports Microsoft.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Web
Imports VDM.ConnectionManager.ConnectionManagerClient
Imports System.Net.Http
Imports System.Net
Imports System.Text.Json
Imports PELLANIA.DeepSea
Imports System.Data.Common
Imports VDM.ConnectionManager
Imports VDM.Reports
Imports System.Diagnostics.Eventing
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports VDM_SaaS
Imports VDM.Common
Imports VDM.Core.ConnectionManagerService

Partial Public Class ConnectionSchema

    ''' <summary>
    ''' Starts empty and is the key passed to GlobalVars.AppConnections.ReturnConnection in every
    ''' log call in this file.
    ''' </summary>
    Private m_ConnectionName As String = ""
    Private m_SchemaTable As New DataTable

    'Filtered Schema Objects as specified by connection properties

    'Detail Data Table Data Adapter to be DYNAMICALLY CREATED

    'Summary Data Table Data Adapter to be Dynamically Created

    'OLEDB Recordset

    'Filled Data Tables
    Private m_Result As New DataTable
    ''' <summary>
    ''' Detail and summary results each have an unfiltered and a filtered table, and all four start
    ''' as empty DataTables, so their properties return an object even before any fill.
    ''' </summary>
    Private m_ResultFiltered As New DataTable
    Private m_SummaryResult As New DataTable
    Private m_SummaryResultFiltered As New DataTable
    Private m_Query As String = ""
    Private m_Where As String = ""
    Private m_LinkStmt As String
    Private m_StrTableName As String = ""
    Private m_Cube As String = ""
    ''' <summary>
    ''' The table is created with TableName "Descriptions", the name it carries inside a DataSet; a
    ''' table assigned through the Descriptions setter keeps its own name instead.
    ''' </summary>
    Private m_Descriptions As New DataTable With {
        .TableName = "Descriptions"
    }
    Private m_ConnectionIsFACS As Boolean = False
    Private m_ConnectionError As String
    Private m_TableList As New List(Of String)
    ''' <summary>
    ''' Starts at 1, and in this file it changes only through the ConnectionAttempts setter.
    ''' </summary>
    Private m_ConnectionAttempts As Integer = 1
    ''' <summary>
    ''' Starts at 39, and in this file it changes only through the Status setter.
    ''' </summary>
    Private m_Status As Integer = 39

    Private m_DataFileInfo As FileTable
    Public Property DataFileInfo() As FileTable
        Get
            Return m_DataFileInfo
        End Get
        Set(ByVal value As FileTable)
            m_DataFileInfo = value
        End Set
    End Property

    Public Property Cube() As String
        Get
            Return m_Cube
        End Get
        Set(ByVal value As String)
            m_Cube = value
        End Set
    End Property

    Public Property SchemaTable() As DataTable
        Get
            Return m_SchemaTable
        End Get
        Set(ByVal value As DataTable)
            m_SchemaTable = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the column group information for ACE datasets.
    ''' </summary>
    Private m_DSColGroups As List(Of ColGroup)
    ''' <summary>
    ''' Assigning to the property name inside the getter sets its return value in VB, the same as
    ''' Return.
    ''' </summary>
    Public Property DSColGroups() As List(Of ColGroup)
        Get
            DSColGroups = m_DSColGroups
        End Get
        Set(ByVal value As List(Of ColGroup))
            m_DSColGroups = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the row group information for ACE datasets.
    ''' </summary>
    Private m_DSRowGroups As List(Of RowGroup)
    Public Property DSRowGroup() As List(Of RowGroup)
        Get
            DSRowGroup = m_DSRowGroups
        End Get
        Set(ByVal value As List(Of RowGroup))
            m_DSRowGroups = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the historical links for ACE datasets.
    ''' </summary>
    Private m_HistoricalLinks As New List(Of VDMTableLink)

    ''' <summary>
    ''' Unlike DSColGroups and DSRowGroup, which stay Nothing until set, HistoricalLinks starts as
    ''' an empty list, so callers can add to it at once.
    ''' </summary>
    Public Property HistoricalLinks() As List(Of VDMTableLink)
        Get
            HistoricalLinks = m_HistoricalLinks
        End Get
        Set(ByVal value As List(Of VDMTableLink))
            m_HistoricalLinks = value
        End Set
    End Property

    Private m_cookieContainer As System.Net.CookieContainer
    ''' <summary>
    ''' This property and handler, openResponse and client below only hold references; nothing in
    ''' this file creates or disposes them.
    ''' </summary>
    Public Property cookieContainer() As System.Net.CookieContainer
        Get
            Return m_cookieContainer
        End Get
        Set(ByVal value As System.Net.CookieContainer)
            m_cookieContainer = value
        End Set
    End Property

    Private m_handler As System.Net.Http.HttpClientHandler
    Public Property handler() As System.Net.Http.HttpClientHandler
        Get
            Return m_handler
        End Get
        Set(ByVal value As System.Net.Http.HttpClientHandler)
            m_handler = value
        End Set
    End Property

    Private m_openResponse As System.Net.Http.HttpResponseMessage
    Public Property openResponse() As System.Net.Http.HttpResponseMessage
        Get
            Return m_openResponse
        End Get
        Set(ByVal value As System.Net.Http.HttpResponseMessage)
            m_openResponse = value
        End Set
    End Property

    Private m_client As System.Net.Http.HttpClient
    Public Property client() As System.Net.Http.HttpClient
        Get
            Return m_client
        End Get
        Set(ByVal value As System.Net.Http.HttpClient)
            m_client = value
        End Set
    End Property

    Private m_ExplicitLinking As Boolean
    Public Property ExplicitLinking() As Boolean
        Get
            ExplicitLinking = m_ExplicitLinking
        End Get
        Set(ByVal value As Boolean)
            m_ExplicitLinking = value
        End Set
    End Property

    Private m_SortStatement As String
    Public Property SortStatement() As String
        Get
            SortStatement = m_SortStatement
        End Get
        Set(ByVal value As String)
            m_SortStatement = value
        End Set
    End Property

    Private m_FromStatement As String
    Public Property FromStatement() As String
        Get
            FromStatement = m_FromStatement
        End Get
        Set(ByVal value As String)
            m_FromStatement = value
        End Set
    End Property

    Private m_VDMSearchString As String
    Public Property VDMSearchString() As String
        Get
            VDMSearchString = m_VDMSearchString
        End Get
        Set(ByVal value As String)
            m_VDMSearchString = value
        End Set
    End Property

    Private m_FilterStatement As String
    Public Property FilterStatement() As String
        Get
            FilterStatement = m_FilterStatement
        End Get
        Set(ByVal value As String)
            m_FilterStatement = value
        End Set
    End Property

    Public Property AvailableSchemas As List(Of String)

    Public Property SearchQueryActive() As Boolean
        Get
            Return m_SearchQueryActive
        End Get
        Set(ByVal value As Boolean)
            m_SearchQueryActive = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return m_Status
        End Get
        Set(ByVal value As Integer)
            m_Status = value
        End Set
    End Property

    Public Property ConnectionAttempts() As Integer
        Get
            Return m_ConnectionAttempts
        End Get
        Set(ByVal value As Integer)
            m_ConnectionAttempts = value
        End Set
    End Property

    ''' <summary>
    ''' The getter hands out the list itself, so a caller's Add or Remove changes this object's
    ''' table list.
    ''' </summary>
    Public Property TableList() As List(Of String)
        Get
            Return m_TableList
        End Get
        Set(ByVal value As List(Of String))
            m_TableList = value
        End Set
    End Property

    Public Property ConnectionError() As String
        Get
            Return m_ConnectionError
        End Get
        Set(ByVal value As String)
            m_ConnectionError = value
        End Set
    End Property

    Public Property ConnectionIsFACS() As Boolean
        Get
            Return m_ConnectionIsFACS
        End Get
        Set(ByVal value As Boolean)
            m_ConnectionIsFACS = value
        End Set
    End Property

    Public Property Descriptions() As DataTable
        Get
            Return m_Descriptions
        End Get
        Set(ByVal value As DataTable)
            m_Descriptions = value
        End Set
    End Property

    Public Property StrTableName() As String
        Get
            Return m_StrTableName
        End Get
        Set(ByVal value As String)
            m_StrTableName = value
        End Set
    End Property

    Public Property LinkStmt() As String
        Get
            Return m_LinkStmt
        End Get
        Set(ByVal value As String)
            m_LinkStmt = value
        End Set
    End Property

    Public Property Query() As String
        Get
            Return m_Query
        End Get
        Set(ByVal value As String)
            m_Query = value
        End Set
    End Property

    Public Property Where() As String
        Get
            Return m_Where
        End Get
        Set(ByVal value As String)
            m_Where = value
        End Set
    End Property

    ''' <summary>
    ''' Initialize OLE DB, SQL or Oracle Client commands for a data connection.
    ''' </summary>
    Public Sub InitializeCommands()

        ' Under Option Compare Text the match is case-insensitive. A type that matches no case,
        ' such as "RevQ SaaS" or "InterProse ACE", leaves the four command and adapter fields as
        ' they were, as do the empty "QuaneVo" and "Microsoft OLE DB for ODBC" cases.
        Select Case m_DConnection.Type

            Case "ODBC"

                ' Each adapter is built around its command as its select command, so the
                ' connection and text that later steps set on that same command are what the
                ' adapter runs when it fills.
                m_CmdFill = New OdbcCommand
                m_DAFill = New OdbcDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OdbcCommand
                m_DAFillSummary = New OdbcDataAdapter(m_CmdFillSummary)

            Case "Oracle"

                m_CmdFill = New Oracle.ManagedDataAccess.Client.OracleCommand
                m_DAFill = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(m_CmdFill)

                m_CmdFillSummary = New Oracle.ManagedDataAccess.Client.OracleCommand
                m_DAFillSummary = New Oracle.ManagedDataAccess.Client.OracleDataAdapter(m_CmdFillSummary)

            Case "Standard ODBC"

                ' "Standard ODBC", "Snowflake" and "Select Platform" build the same Odbc pair as
                ' "ODBC"; only the type string differs.
                m_CmdFill = New OdbcCommand
                m_DAFill = New OdbcDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OdbcCommand
                m_DAFillSummary = New OdbcDataAdapter(m_CmdFillSummary)

            Case "Rocket U2"
                m_CmdFill = New U2Command()
                m_DAFill = New U2DataAdapter(m_CmdFill)

                m_CmdFillSummary = New U2Command()
                m_DAFillSummary = New U2DataAdapter(m_CmdFillSummary)
            Case "Snowflake"
                m_CmdFill = New OdbcCommand
                m_DAFill = New OdbcDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OdbcCommand
                m_DAFillSummary = New OdbcDataAdapter(m_CmdFillSummary)
            Case "Select Platform"
                m_CmdFill = New OdbcCommand
                m_DAFill = New OdbcDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OdbcCommand
                m_DAFillSummary = New OdbcDataAdapter(m_CmdFillSummary)
            Case "OLEDB"

                m_CmdFill = New OleDbCommand
                m_DAFill = New OleDbDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OleDbCommand
                m_DAFillSummary = New OleDbDataAdapter(m_CmdFillSummary)

            Case "MS Access"

                m_CmdFill = New OleDb.OleDbCommand
                m_DAFill = New OleDbDataAdapter(m_CmdFill)

                m_CmdFillSummary = New OleDb.OleDbCommand
                m_DAFillSummary = New OleDbDataAdapter(m_CmdFillSummary)

            Case "SQL Client"

                ' Full names are needed because both System.Data.SqlClient and
                ' Microsoft.Data.SqlClient are imported and both define SqlCommand, so an
                ' unqualified name would be ambiguous.
                m_CmdFill = New Microsoft.Data.SqlClient.SqlCommand
                m_DAFill = New Microsoft.Data.SqlClient.SqlDataAdapter(m_CmdFill)

                m_CmdFillSummary = New Microsoft.Data.SqlClient.SqlCommand
                m_DAFillSummary = New Microsoft.Data.SqlClient.SqlDataAdapter(m_CmdFillSummary)

            Case "InterSystems Caché"
                m_CmdFill = New InterSystems.Data.CacheClient.CacheCommand
                m_DAFill = New InterSystems.Data.CacheClient.CacheDataAdapter(m_CmdFill)

                m_CmdFillSummary = New InterSystems.Data.CacheClient.CacheCommand
                m_DAFillSummary = New InterSystems.Data.CacheClient.CacheDataAdapter(m_CmdFillSummary)
            Case "InterSystems IRIS"
                m_CmdFill = New InterSystems.Data.IRISClient.IRISCommand
                m_DAFill = New InterSystems.Data.IRISClient.IRISDataAdapter(m_CmdFill)

                m_CmdFillSummary = New InterSystems.Data.IRISClient.IRISCommand
                m_DAFillSummary = New InterSystems.Data.IRISClient.IRISDataAdapter(m_CmdFillSummary)
            Case "Datasent"
                ' "Datasent" uses the same Microsoft.Data.SqlClient pair as "SQL Client".
                m_CmdFill = New Microsoft.Data.SqlClient.SqlCommand
                m_DAFill = New Microsoft.Data.SqlClient.SqlDataAdapter(m_CmdFill)

                m_CmdFillSummary = New Microsoft.Data.SqlClient.SqlCommand
                m_DAFillSummary = New Microsoft.Data.SqlClient.SqlDataAdapter(m_CmdFillSummary)
            Case "QuaneVo"

            Case "InterSystems IRIS for Health"
                ' "InterSystems IRIS for Health" uses the same IRIS client classes as
                ' "InterSystems IRIS".
                m_CmdFill = New InterSystems.Data.IRISClient.IRISCommand
                m_DAFill = New InterSystems.Data.IRISClient.IRISDataAdapter(m_CmdFill)

                m_CmdFillSummary = New InterSystems.Data.IRISClient.IRISCommand
                m_DAFillSummary = New InterSystems.Data.IRISClient.IRISDataAdapter(m_CmdFillSummary)
            Case "Microsoft OLE DB for ODBC"

            Case "MySQL"
                m_CmdFill = New MySql.Data.MySqlClient.MySqlCommand
                m_DAFill = New MySql.Data.MySqlClient.MySqlDataAdapter(m_CmdFill)

                m_CmdFillSummary = New MySql.Data.MySqlClient.MySqlCommand
                m_DAFillSummary = New MySql.Data.MySqlClient.MySqlDataAdapter(m_CmdFillSummary)
        End Select

        ' The entry reports success after the Select for every type, including those that matched
        ' no case or an empty one.
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Initialized fill commands.",,
                                "Initialize Commands", "Success", 32481, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName))

    End Sub

    ''' <summary>
    ''' Set connection NLS format settings for Oracle Clients
    ''' </summary>
    Public Sub SetNLSFormat()

        Try
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Setting NLS Format to: ALTER SESSION SET NLS_DATE_FORMAT = 'YYYY-MM-DD'",,
                        "SetNLSFormat", "Info", 32485, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName))

            Dim cmdQuery As String = "ALTER SESSION SET NLS_DATE_FORMAT = 'YYYY-MM-DD'"
            ' Runs on m_DConnection.Connection, which must already be an open Oracle connection
            ' for ExecuteNonQuery to succeed. The setting lasts for that session, so later
            ' date-to-text conversions on it give year, month and day joined by hyphens.
            Dim cmdAlterSession As New Oracle.ManagedDataAccess.Client.OracleCommand(cmdQuery, m_DConnection.Connection)
            cmdAlterSession.ExecuteNonQuery()

        Catch ex As Exception
            ' Failures are logged and not rethrown, so the caller carries on with the session's
            ' existing date format.
            GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Error setting connection NLS Format",,
                    "SetNLSFormat", "Error", 32484, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName))
        End Try

    End Sub

    ''' <summary>
    ''' Initialize fill commands to be used for fill data tables of a data connection.
    ''' </summary>
    Public Sub InitializeCommandsConnection()

        ' This type sets ActiveConnection rather than Connection on both commands. For any type,
        ' this method works on the objects InitializeCommands left in the fields, so that call
        ' must come first.
        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then

            m_CmdFill.ActiveConnection = m_DConnection.Connection
            m_CmdFillSummary.ActiveConnection = m_DConnection.Connection

        ElseIf m_DConnection.Type <> "RevQ SaaS" AndAlso m_DConnection.Type <> "InterSystems DeepSee" AndAlso m_DConnection.Type <> "InterSystems IRIS BI" AndAlso m_DConnection.Type <> "InterProse ACE" AndAlso m_DConnection.Type <> "QuaneVo" Then

            ' The five types excluded above are skipped because InitializeCommandString stores
            ' plain query text for them, which has no Connection or CommandTimeout to set.
            m_CmdFillSummary.Connection = m_DConnection.Connection
            ' For ADO.NET commands a CommandTimeout of 0 means no time limit, so long detail or
            ' summary queries are never cut off by the provider.
            m_CmdFillSummary.CommandTimeout = 0
            m_CmdFill.Connection = m_DConnection.Connection
            m_CmdFill.CommandTimeout = 0

        End If

        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Set fill-commands connection.",,
                            "Initialize Commands Connection", "Success", 32482, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName))

    End Sub

    ''' <summary>
    ''' Initialize fill command strings to be used for fill data tables of a data connection.
    ''' </summary>
    ''' <param name="DetailQuery">The string containing the detail query.</param>
    ''' <param name="SummaryQuery">The string containing the summary query.</param>
    Public Sub InitializeCommandString(ByVal DetailQuery As String, ByVal SummaryQuery As String)

        If m_DConnection.Type = "Microsoft OLE DB for ODBC" Then

            ' Both commands must already exist, or setting CommandText fails; the adapters that
            ' wrap them pick up the new text on their next fill.
            m_CmdFillSummary.CommandText = SummaryQuery
            m_CmdFill.CommandText = DetailQuery

        ElseIf m_DConnection.Type = "RevQ SaaS" Then

            ' For this type and the four below, the fields receive the query strings themselves,
            ' replacing whatever they held, so from here on they hold text rather than commands.
            m_CmdFill = DetailQuery
            m_CmdFillSummary = SummaryQuery

        ElseIf m_DConnection.Type = "InterProse ACE" Then

            m_CmdFill = DetailQuery
            m_CmdFillSummary = SummaryQuery

        ElseIf m_DConnection.Type = "InterSystems DeepSee" Then

            m_CmdFill = DetailQuery
            m_CmdFillSummary = SummaryQuery

        ElseIf m_DConnection.Type = "InterSystems IRIS BI" Then

            m_CmdFill = DetailQuery
            m_CmdFillSummary = SummaryQuery

        ElseIf m_DConnection.Type = "QuaneVo" Then
            m_CmdFill = DetailQuery
            m_CmdFillSummary = SummaryQuery
        Else

            ' All remaining types set CommandText on the commands made by InitializeCommands. If
            ' that call did not run for this connection, the fields hold whatever they held
            ' before.
            m_CmdFillSummary.CommandText = SummaryQuery
            m_CmdFill.CommandText = DetailQuery

        End If

        ' Logged as success whichever branch ran.
        GlobalVars.WriteLog(GlobalVars.ProcessID, GlobalVars.CQVFileName, "Set command text.",,
                            "Initialize Command String", "Success", 32483, GlobalVars.AppConnections.ReturnConnection(m_ConnectionName))

    End Sub

    Public Property Result() As DataTable
        Get
            Return m_Result
        End Get
        Set(ByVal value As DataTable)
            m_Result = value
        End Set
    End Property

    Public Property ResultFiltered() As DataTable
        Get
            Return m_ResultFiltered
        End Get
        Set(ByVal value As DataTable)
            m_ResultFiltered = value
        End Set
    End Property

    Public Property SummaryResult() As DataTable
        Get
            Return m_SummaryResult
        End Get
        Set(ByVal value As DataTable)
            m_SummaryResult = value
        End Set
    End Property

    Public Property SummaryResultFiltered() As DataTable
        Get
            Return m_SummaryResultFiltered
        End Get
        Set(ByVal value As DataTable)
            m_SummaryResultFiltered = value
        End Set
    End Property

#Region "ACE SERVER MEMBER INFO"

    ''' <summary>
    ''' Use member caption to search for member info object in the specified member info array.
    ''' </summary>
    ''' <param name="Members">The array of member info objects to search.</param>
    ''' <param name="Name">The string containing the member caption to look for.</param>
    Private Function GetMemberInfo(ByVal Members() As PELLANIA.DeepSea.SeeQueryResults.MemberInfo, ByVal Name As String) As PELLANIA.DeepSea.SeeQueryResults.MemberInfo

        Dim I As Integer

        ' Runs two passes over the array. In the first, "null" is searched as "<null>"; in the
        ' second, "<null>" is searched as "null". Example: for Name "null" with captions {"A",
        ' "null"}, the first pass finds no "<null>" and the second pass returns the "null" member.
        ' Any other name is searched unchanged in both passes.
        For I = 0 To Members.Count - 1

            ' Because Option Compare Text is on, "NULL" or "Null" also matches here, and caption
            ' comparisons below ignore case as well.
            If Name = "null" Then Name = "<null>"

            If Members(I).text = Name Then

                ' The first match in array order wins, so duplicate captions always resolve to the
                ' earliest member.
                GetMemberInfo = Members(I)

                Exit Function

            End If

        Next

        For I = 0 To Members.Count - 1

            ' Renames the value back so that captions stored as the literal "null" are still
            ' found.
            If Name = "<null>" Then Name = "null"

            If Members(I).text = Name Then

                GetMemberInfo = Members(I)

                Exit Function

            End If

        Next

        ' Reached when no caption matches, including when the array is empty and neither loop
        ' runs.
        GetMemberInfo = Nothing

    End Function

    ''' <summary>
    ''' Use member id to search for member info object in the specified member info array.
    ''' </summary>
    ''' <param name="Members">The array of member info objects to search.</param>
    ''' <param name="ID">The string containing the member id to look for.</param>
    Private Function GetMemberInfoByID(ByVal Members() As PELLANIA.DeepSea.SeeQueryResults.MemberInfo, ByVal ID As String) As PELLANIA.DeepSea.SeeQueryResults.MemberInfo

        Dim I As Integer

        For I = 0 To Members.Count - 1

            ' Both sides are upper-cased and have every occurrence of a marker removed before
            ' comparing: "MEMBERINFO_" from the member's _ID and "MEMBER_" from the ID passed in.
            ' Example: _ID "memberinfo_12" becomes "12" and ID "Member_12" becomes "12", so they
            ' match. The first match in array order is returned.
            If Members(I)._ID.ToUpper.Replace("MEMBERINFO_", "") = ID.ToUpper.Replace("MEMBER_", "") Then

                GetMemberInfoByID = Members(I)

                Exit Function

            End If

        Next

        ' Nothing signals that no member's stripped ID matched, including when the array is empty.
        GetMemberInfoByID = Nothing

    End Function

#End Region

End Class
